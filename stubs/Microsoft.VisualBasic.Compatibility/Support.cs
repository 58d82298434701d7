// Stand-in for the VB6 compatibility library Microsoft.VisualBasic.Compatibility (not to be had):
// the twips-to-pixels conversions, at the screen's resolution (1440 twips an inch).
using System.Drawing;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
    public static class Support
    {
        public static double TwipsToPixelsX(double X)
        {
            return X * ScreenDpi(true) / 1440.0;
        }

        public static double TwipsToPixelsY(double Y)
        {
            return Y * ScreenDpi(false) / 1440.0;
        }

        private static float ScreenDpi(bool x)
        {
            using (Graphics g = Graphics.FromHwnd(System.IntPtr.Zero))
                return x ? g.DpiX : g.DpiY;
        }
    }
}

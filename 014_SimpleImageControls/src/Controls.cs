/*
 * Provides an extension method that asks Windows whether a WinForms control has any area pending
 * repaint right after invalidating it, as a test of actual visibility rather than the Visible
 * flag.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Simple.ImageControls
{
    internal static class Controls
    {
        /// <summary>
        /// Sequential layout keeps the four fields in the order the Win32 RECT structure expects.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct RECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;

            public int Width
            {
                get { return Right - Left; }
            }
            public int Height
            {
                get { return Bottom - Top; }
            }
        }

        [DllImport("user32.dll")]
        internal static extern bool GetUpdateRect(IntPtr hWnd, ref RECT rect, bool bErase);

        public static bool IsControlVisibleToUser(this Control control)
        {
            // http://stackoverflow.com/questions/329461/actual-visibility-of-control

            try
            {
                // Invalidating first gives the window a pending update region; GetUpdateRect then
                // returns whether that region is non-empty, writing its bounds into the rectangle
                // passed in.
                control.Invalidate();
                var controlRectangle = control.Bounds;
                var updateRectangle = new RECT
                {
                    Left = controlRectangle.Left,
                    Right = controlRectangle.Right,
                    Top = controlRectangle.Top,
                    Bottom = controlRectangle.Bottom
                };
                return GetUpdateRect(control.Handle, ref updateRectangle, false);
            }
            catch
            {
                // Any exception, such as failing to obtain the handle, counts as not visible.
                return false;
            }
        }
    }
}

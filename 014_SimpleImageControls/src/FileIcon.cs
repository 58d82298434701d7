/*
 * Fetches the shell's icon for a file path through SHGetFileInfo and converts between
 * System.Drawing bitmaps and WPF bitmap sources. The two icon getters differ only in the size
 * flag. Each copies the native icon into a managed Icon and destroys the native handle before
 * returning, so callers own only the copy. GetIconBitmap chains a getter with ToBitmap and
 * ToWpfBitmap to yield a frozen WPF image, or null when no icon was obtained. Both conversions
 * pass through an in-memory BMP stream.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media.Imaging;

namespace Simple.ImageControls
{
    public static class FileIcon
    {
        #region Struct
        /// <summary>
        /// Sequential layout and fixed buffer sizes give Marshal.SizeOf the size that is passed to
        /// the shell call along with the struct.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        struct SHFILEINFO
        {
            public IntPtr hIcon;
            public IntPtr iIcon;
            public uint dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
            public string szTypeName;
        };
        #endregion

        #region Constantes
        private const uint SHGFI_ICON = 0x000000100;     // get icon
        /// <summary>
        /// The large-icon flag is zero, so SHGFI_ICON on its own already asks for the large icon.
        /// </summary>
        private const uint SHGFI_LARGEICON = 0x000000000;     // get large icon
        private const uint SHGFI_SMALLICON = 0x000000001;     // get small icon
        #endregion

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool DestroyIcon(IntPtr hIcon);

        [DllImport("shell32.dll")]
        private static extern IntPtr SHGetFileInfo(string pszPath,
                                                    uint dwFileAttributes,
                                                    ref SHFILEINFO psfi,
                                                    uint cbSizeFileInfo,
                                                    uint uFlags);

        public static Icon GetLargeIcon(string file)
        {
            try
            {
                SHFILEINFO shinfo = new SHFILEINFO();
                // The return value is ignored; the struct starts zeroed, so a failed lookup leaves
                // hIcon as zero.
                SHGetFileInfo(file, 0, ref shinfo, (uint)Marshal.SizeOf(shinfo), SHGFI_ICON);
                try
                {
                    // Clone gives an Icon that no longer depends on the native handle, which is
                    // what lets the finally block destroy that handle at once.
                    return (Icon)System.Drawing.Icon.FromHandle(shinfo.hIcon).Clone();
                }
                finally
                {
                    // Runs after the clone, so the returned copy is unaffected; a zero handle is
                    // not destroyed.
                    if (shinfo.hIcon != IntPtr.Zero) DestroyIcon(shinfo.hIcon);
                }
            }
            catch
            {
                // Any exception from the lookup or the copy is swallowed and reported as null,
                // which GetIconBitmap checks for.
                return null;
            }
        }

        public static Icon GetSmallIcon(string file)
        {
            try
            {
                SHFILEINFO shinfo = new SHFILEINFO();
                // Same sequence as GetLargeIcon, with SHGFI_SMALLICON added to the flags.
                SHGetFileInfo(file, 0, ref shinfo, (uint)Marshal.SizeOf(shinfo), SHGFI_ICON | SHGFI_SMALLICON);
                try
                {
                    return (Icon)System.Drawing.Icon.FromHandle(shinfo.hIcon).Clone();
                }
                finally
                {
                    if (shinfo.hIcon != IntPtr.Zero) DestroyIcon(shinfo.hIcon);
                }
            }
            catch
            {
                return null;
            }
        }
        
        public static BitmapImage GetIconBitmap(string file, bool LargeIcon=false)
        {
            System.Drawing.Icon icon; 
            if (LargeIcon)
                icon = GetLargeIcon(file);
            else
                icon = GetSmallIcon(file);

            if (icon == null) return null;

            // ToWpfBitmap builds a BitmapImage, so the as cast keeps the frozen image rather than
            // yielding null.
            return icon.ToBitmap().ToWpfBitmap() as BitmapImage;
        }

        public static Bitmap ToWinFormsBitmap(this BitmapSource bitmapsource)
        {
            using (var stream = new MemoryStream())
            {
                // Encodes the WPF source as BMP in memory so GDI+ can decode it.
                BitmapEncoder encoder = new BmpBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(bitmapsource));
                encoder.Save(stream);

                using (var Mybitmap = new Bitmap(stream))
                {
                    // A Bitmap read from a stream needs that stream for its lifetime; copying into
                    // a new Bitmap detaches the result so the stream and the intermediate bitmap
                    // can both be disposed here.
                    return new Bitmap(Mybitmap);
                }
            }
        }
        public static BitmapSource ToWpfBitmap(this Bitmap bitmap)
        {
            using (var stream = new MemoryStream())
            {
                bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp);

                // Rewinds after the save, otherwise decoding would start at the end of the stream.
                stream.Position = 0;
                var result = new BitmapImage();
                result.BeginInit();
                // According to MSDN, "The default OnDemand cache option retains access to the stream until the image is needed."
                // Force the bitmap to load right now so we can dispose the stream.
                result.CacheOption = BitmapCacheOption.OnLoad;
                result.StreamSource = stream;
                result.EndInit();
                // Freezing makes the image read-only and usable from threads other than the one
                // that created it.
                result.Freeze();
                return result;
            }
        }
    }
}

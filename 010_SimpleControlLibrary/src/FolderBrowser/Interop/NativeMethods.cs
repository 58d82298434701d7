using System;
using System.Runtime.InteropServices;

namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    /// <summary>
    /// Shell declarations of the folder dialog.
    /// </summary>
    internal static class NativeMethods
    {
        /// <summary>
        /// IFileDialog options.
        /// </summary>
        [Flags]
        internal enum FOS : uint
        {
            FOS_NOCHANGEDIR = 0x8,
            FOS_PICKFOLDERS = 0x20,
            FOS_FORCEFILESYSTEM = 0x40
        }

        internal enum SIGDN : uint
        {
            SIGDN_FILESYSPATH = 0x80058000
        }

        /// <summary>
        /// How IKnownFolderManager.FindFolderFromPath matches a path.
        /// </summary>
        internal enum FFFP_MODE
        {
            FFFP_EXACTMATCH,
            FFFP_NEARESTPARENTMATCH
        }

        /// <summary>
        /// Passed to IKnownFolderManager.RegisterFolder, which nothing here calls; its fields are
        /// left out.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct KNOWNFOLDER_DEFINITION
        {
        }

        [DllImport("shell32.dll", CharSet = CharSet.Unicode, PreserveSig = false)]
        internal static extern void SHCreateItemFromParsingName(string pszPath, IntPtr pbc, [In] ref Guid riid, [MarshalAs(UnmanagedType.Interface)] out IShellItem ppv);
    }
}

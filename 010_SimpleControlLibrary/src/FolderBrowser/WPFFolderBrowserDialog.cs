using Simple.ControlLibrary.FolderBrowser.Interop;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace Simple.ControlLibrary.FolderBrowser
{
    /// <summary>
    /// The Windows folder picker: the common file-open dialog set to pick folders.
    /// </summary>
    public class WPFFolderBrowserDialog
    {
        const string CLSID_FileOpenDialog = "DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7";

        public WPFFolderBrowserDialog(string title)
        {
            Title = title;
        }

        public string Title { get; set; }

        /// <summary>
        /// The folder the dialog opens in, when it exists.
        /// </summary>
        public string InitialDirectory { get; set; }

        /// <summary>
        /// The folder chosen; empty until one is.
        /// </summary>
        public string FileName { get; private set; } = string.Empty;

        /// <summary>
        /// True when a folder was chosen, false on cancel.
        /// </summary>
        public bool? ShowDialog()
        {
            var dialog = (IFileDialog)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid(CLSID_FileOpenDialog)));
            try
            {
                dialog.SetOptions(NativeMethods.FOS.FOS_PICKFOLDERS | NativeMethods.FOS.FOS_FORCEFILESYSTEM | NativeMethods.FOS.FOS_NOCHANGEDIR);
                dialog.SetTitle(Title);
                if (!string.IsNullOrEmpty(InitialDirectory) && Directory.Exists(InitialDirectory))
                {
                    var iid = typeof(IShellItem).GUID;
                    NativeMethods.SHCreateItemFromParsingName(InitialDirectory, IntPtr.Zero, ref iid, out IShellItem folder);
                    dialog.SetFolder(folder);
                }

                Window owner = Dialogs.GetCurrentWindow();
                int hr = dialog.Show(owner == null ? IntPtr.Zero : new WindowInteropHelper(owner).Handle);
                if (hr == unchecked((int)(0x80070000 | (uint)Win32ErrorCode.ERROR_CANCELLED))) return false;
                if (hr != (int)HRESULT.S_OK) Marshal.ThrowExceptionForHR(hr);

                dialog.GetResult(out IShellItem item);
                item.GetDisplayName(NativeMethods.SIGDN.SIGDN_FILESYSPATH, out string path);
                FileName = path;
                return true;
            }
            finally
            {
                Marshal.ReleaseComObject(dialog);
            }
        }
    }
}

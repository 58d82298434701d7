using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    /// <summary>
    /// Exposes a method that represents a modal Windows dialog box.
    /// </summary>
    /// <remarks>
    /// All objects that present a modal Windows dialog box must implement the IModalWindow interface.
    /// The IFileDialog interface inherits IModalWindow.
    ///
    /// The reference documentation for this type can be found here:
    /// http://msdn.microsoft.com/en-us/library/dd940498(VS.85).aspx
    /// </remarks>
    [ComImport, Guid("b4db1657-70d7-485e-8e3e-6fcb5a5c1802"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IModalWindow
    {
        /// <summary>
        /// Displays the modal window.
        /// </summary>
        /// <param name="parent">A pointer to the parent window.</param>
        [PreserveSig]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int Show([In]IntPtr parent);
    }
}

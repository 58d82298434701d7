using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    /// <summary>
    /// Provides access to the Folder Manager object, which provides methods for
    /// working with known folders, including enumerating, querying for specific
    /// known folders, and registering new known folders.
    /// </summary>
    /// <remarks>
    /// Apps and system components can use the methods of the IKnownFolderManager
    /// interface to retrieve a pointer to an IKnownFolder implementation for a
    /// specific folder, to register new known folders, and so on.
    ///
    /// The reference documentation for this type can be found here:
    /// http://msdn.microsoft.com/en-us/library/dd378457(VS.85).aspx
    /// </remarks>
    [ComImport, Guid("44BEAAEC-24F4-4E90-B3F0-23D258FBB146"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IKnownFolderManager
    {
        /// <summary>
        /// Converts the Shell's special folder identifier number (CSIDL) to its
        /// corresponding FOLDERID for a known folder.
        /// </summary>
        /// <param name="nCsidl">The CSIDL identifier to convert to a FOLDERID.</param>
        /// <param name="pfid">When this method returns, contains a pointer to the FOLDERID corresponding to the CSIDL.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void FolderIdFromCsidl([In] int nCsidl, out Guid pfid);

        /// <summary>
        /// Converts a FOLDERID for a known folder to its corresponding CSIDL.
        /// </summary>
        /// <param name="rfid">The FOLDERID to convert to a CSIDL.</param>
        /// <param name="pnCsidl">When this method returns, contains a pointer to the CSIDL corresponding to the FOLDERID.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void FolderIdToCsidl([In] ref Guid rfid, out int pnCsidl);

        /// <summary>
        /// Returns the known folders Category Ids.
        /// </summary>
        /// <param name="ppKFId">When this method returns, contains an array of pointers to the known folder identifiers (as GUIDs).</param>
        /// <param name="pCount">When this method returns, contains the number of GUIDs returned in ppKFId.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetFolderIds([Out] out IntPtr ppKFId, [In, Out] ref uint pCount);

        /// <summary>
        /// Returns a known folder object based on its KNOWNFOLDERID.
        /// </summary>
        /// <param name="rfid">
        /// Type: REFKNOWNFOLDERID
        /// The KNOWNFOLDERID of the folder requested.
        /// </param>
        /// <param name="ppkf">
        /// Type: IKnownFolder**
        /// When this method returns, contains the address of a pointer to the IKnownFolder object, or NULL if the folder is not found.
        /// </param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetFolder([In] ref Guid rfid, [Out, MarshalAs(UnmanagedType.Interface)] out IKnownFolder ppkf);

        /// <summary>
        /// Returns a known folder object based on the known folder's canonical name.
        /// </summary>
        /// <param name="pszCanonicalName">
        /// Type: LPCWSTR
        /// A Unicode (UTF16) string that contains the canonical name of the known folder. To retrieve the information respective to the Quick Launch toolbar, use the name FolderDescriptions.QuickLaunch.CanonicalName.
        /// </param>
        /// <param name="ppkf">
        /// Type: IKnownFolder**
        /// When this method returns, contains the address of a pointer to the IKnownFolder object, or NULL if the folder is not found.
        /// </param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetFolderByName([In, MarshalAs(UnmanagedType.LPWStr)] string pszCanonicalName, [Out, MarshalAs(UnmanagedType.Interface)] out IKnownFolder ppkf);

        /// <summary>
        /// Registers a new known folder with the Known Folder Manager, providing a definition
        /// of the folder via a KNOWNFOLDER_DEFINITION structure.
        /// </summary>
        /// <param name="rfid">The FOLDERID that identifies the folder to be registered.</param>
        /// <param name="pKFD">The KNOWNFOLDER_DEFINITION structure that defines the known folder.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RegisterFolder(
        [In] ref Guid rfid,
        [In] ref NativeMethods.KNOWNFOLDER_DEFINITION pKFD
        );

        /// <summary>
        /// Removes knowledge of the specified known folder from the system.
        /// </summary>
        /// <param name="rfid">The FOLDERID that identifies the folder to be removed.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UnregisterFolder([In] ref Guid rfid);

        /// <summary>
        /// Returns an IKnownFolder object to represent a known folder, given a path within the folder.
        /// </summary>
        /// <param name="pszPath">The path to search for.</param>
        /// <param name="mode">How the path should be matched.</param>
        /// <param name="ppkf">When this method returns, contains a pointer to the IKnownFolder representing the known folder.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void FindFolderFromPath(
        [In,MarshalAs(UnmanagedType.LPWStr)] string pszPath,
        [In] NativeMethods.FFFP_MODE mode,
        [Out, MarshalAs(UnmanagedType.Interface)] out IKnownFolder ppkf);

        /// <summary>
        /// Returns an IKnownFolder object to represent a known folder, given a path within the folder.
        /// </summary>
        /// <param name="pidl">The path to search for provided in PIDL format.</param>
        /// <param name="ppkf">When this method returns, contains a pointer to the IKnownFolder representing the known folder.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void FindFolderFromIDList(
        [In] IntPtr pidl,
        [Out, MarshalAs(UnmanagedType.Interface)] out IKnownFolder ppkf);

        /// <summary>
        /// Redirects a known folder to a new location.
        /// </summary>
        /// <param name="rfid">The FOLDERID of the known folder to be redirected.</param>
        /// <param name="hwnd">The HWND of the parent window in case a dialog box is displayed to the user requiring input or notification.</param>
        /// <param name="Flags">The KF_REDIRECT_FLAGS-typed values that indicate the operation of this method.</param>
        /// <param name="pszTargetPath">The new path of the known folder.</param>
        /// <param name="cFolders">The number of AFFECTED members in the pExcludes array.</param>
        /// <param name="pExclusion">An array of KNOWN_FOLDERIDS members that specifies folders to exclude from this redirection operation. If null, then all folders can be redirected.</param>
        /// <param name="ppszError">When this method returns and if it has been instructed to return an error folder, contains the path of the new folder created, possibly with a modified name.</param>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Redirect(
        [In] ref Guid rfid,
        [In] IntPtr hwnd,
        [In] uint Flags,
        [In, MarshalAs(UnmanagedType.LPWStr)] string pszTargetPath,
        [In] uint cFolders,
        [In] ref Guid pExclusion,
        [Out, MarshalAs(UnmanagedType.LPWStr)] out string ppszError);
    }
}

namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    internal enum Win32ErrorCode
    {
        /// <summary>
        /// This is a raw Win32 code; wrapped as an HRESULT it reads 0x800704C7.
        /// </summary>
        ERROR_CANCELLED = 1223        // The operation was canceled by the user.
    }
}

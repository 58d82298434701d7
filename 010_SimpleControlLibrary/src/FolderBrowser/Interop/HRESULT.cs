/*
 * Names four COM HRESULT status codes; the long base type lets the high-bit error values fit.
 */
namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    /// <remarks>http://msdn.microsoft.com/en-us/library/ms690088.aspx</remarks>
    internal enum HRESULT : long
    {
        S_FALSE = 0x0001,
        S_OK = 0x0000,
        E_INVALIDARG = 0x80070057,
        E_OUTOFMEMORY = 0x8007000E
    }
}

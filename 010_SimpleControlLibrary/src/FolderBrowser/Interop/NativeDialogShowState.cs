// ReSharper disable once CheckNamespace
namespace Simple.ControlLibrary.FolderBrowser.Interop
{
    /// <summary>
    /// Current dialog show state
    /// </summary>
    internal enum NativeDialogShowState
    {
        /// <summary>
        /// PreShow is value zero, so it is the default of any unassigned field.
        /// </summary>
        PreShow,
        Showing,
        Closing,
        Closed
    }
}

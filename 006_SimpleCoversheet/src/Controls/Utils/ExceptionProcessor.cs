using System;

using SimpleCoverSheetShared;
using SimpleCoverSheetShared.Log;

namespace SimpleCoversheet.Controls.Utils
{
    /// <summary>
    /// Reports an error of the coversheet controls: writes it to the coversheet log and shows
    /// its message to the user, unless the program runs hidden (<c>/hide</c>).
    /// </summary>
    public static class ExceptionProcessor
    {
        public static void Process(Exception exception)
        {
            SCSLog.WriteError(exception);

            if (!CommandLine.Instance.HideGUI)
            {
                string sMessage = exception.Message;
                if (exception.InnerException != null)
                {
                    sMessage += Environment.NewLine + exception.InnerException.Message;
                }
                SCSLog.ShowError(sMessage);
            }
        }
    }
}

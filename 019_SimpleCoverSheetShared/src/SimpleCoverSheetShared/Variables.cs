/*
 * A process-wide flag: while it is true, SCSLog.ShowError(string) shows no dialog.
 */
namespace SimpleCoverSheetShared
{
    public static class Variables
    {
        public static bool IsTemplate = false;
    }
}

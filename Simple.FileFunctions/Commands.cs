/*
 * Small WPF helpers: a command built from two delegates, and a disposable that shows the wait
 * cursor while a using block runs.
 */
using System;
using System.Windows.Input;

namespace Simple.FileFunctions
{
    /// <summary>An ICommand whose execute and can-execute steps are set as delegates.</summary>
    public class SimpleCommand : ICommand
    {
        public Predicate<object> CanExecuteDelegate { get; set; }
        public Action<object> ExecuteDelegate { get; set; }

        public bool CanExecute(object parameter)
        {
            // With no predicate set the command can always run.
            return CanExecuteDelegate == null || CanExecuteDelegate(parameter);
        }

        public void Execute(object parameter)
        {
            if (ExecuteDelegate != null) ExecuteDelegate(parameter);
        }

        public event EventHandler CanExecuteChanged
        {
            // Handlers go to CommandManager, so WPF re-asks CanExecute on its own requery and not
            // when the delegates are replaced.
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }
    }

    /// <summary>Shows the wait cursor over the application until disposed.</summary>
    public class WaitCursor : IDisposable
    {
        readonly Cursor previous;

        public WaitCursor()
        {
            previous = Mouse.OverrideCursor;
            Mouse.OverrideCursor = Cursors.Wait;
        }

        public void Dispose()
        {
            // Restores the cursor seen at construction, so nested WaitCursors disposed in reverse
            // order end with the outer one's cursor.
            Mouse.OverrideCursor = previous;
        }
    }
}

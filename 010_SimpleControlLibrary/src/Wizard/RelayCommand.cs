using Simple.FileFunctions;
using System;

namespace Simple.ControlLibrary.Wizard
{
    /// <summary>
    /// A SimpleCommand made from its delegates; without a canExecute delegate it can always run.
    /// </summary>
    public class RelayCommand : SimpleCommand
    {
        public RelayCommand(Action<object> execute, Predicate<object> canExecute = null)
        {
            ExecuteDelegate = execute;
            CanExecuteDelegate = canExecute;
        }
    }
}

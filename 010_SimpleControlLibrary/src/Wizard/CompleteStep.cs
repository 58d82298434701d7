using Simple.ControlLibrary.Wizard.Models;
using System;
using System.ComponentModel;

namespace Simple.ControlLibrary.Wizard
{
    /// <summary>
    /// One step of a wizard: its view model, the view that shows it, whether the user has reached
    /// it, and the wizard it belongs to.
    /// </summary>
    public class CompleteStep<WizardBusinessObject> : IProvideViewType, INotifyPropertyChanged
    {
        bool _visited;

        public WizardStepViewModelBase<WizardBusinessObject> ViewModel { get; set; }

        public Type ViewType { get; set; }

        /// <summary>
        /// The wizard view enables a step's button once the step has been visited.
        /// </summary>
        public bool Visited
        {
            get { return _visited; }
            set
            {
                if (value != _visited)
                {
                    _visited = value;
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Visited"));
                }
            }
        }

        public WizardViewModel<WizardBusinessObject> Steps { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}

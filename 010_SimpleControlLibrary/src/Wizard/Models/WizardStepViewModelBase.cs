using System.Collections.Generic;
using System.ComponentModel;

namespace Simple.ControlLibrary.Wizard.Models
{
    /// <summary>
    /// Base of every step's view model: the business object that all steps of a wizard share, the
    /// step's name and validity, its route options and whether it is the current step.
    /// </summary>
    public abstract class WizardStepViewModelBase<WizardBusinessObject> : INotifyPropertyChanged
    {
        bool _isCurrentStep;

        protected WizardStepViewModelBase(WizardBusinessObject businessObject)
        {
            BusinessObject = businessObject;
        }

        public WizardBusinessObject BusinessObject { get; private set; }

        public abstract string DisplayName { get; }

        /// <summary>
        /// The wizard moves on from this step only while it is valid.
        /// </summary>
        public abstract bool IsValid();

        public bool IsCurrentStep
        {
            get { return _isCurrentStep; }
            set
            {
                if (value != _isCurrentStep)
                {
                    _isCurrentStep = value;
                    OnPropertyChanged("IsCurrentStep");
                }
            }
        }

        /// <summary>
        /// The step's route options; the selected one decides which later steps are skipped.
        /// </summary>
        public RouteOptionGroup RouteOptionGroup { get; private set; }

        public void SetRouteOptionGroup(List<IRouteOption> options)
        {
            RouteOptionGroup = new RouteOptionGroup(options);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}

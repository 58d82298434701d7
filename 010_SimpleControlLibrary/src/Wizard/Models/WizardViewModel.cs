/*
 * A generic wizard view model that wraps a StepManager, which holds the active route of steps as a
 * linked list, and exposes Next, Previous and Cancel commands for binding. ProvideSteps must be
 * called after construction and before the commands or CurrentLinkedListStep are used, because
 * those members read the manager's current node. Moving forward requires the current step's view
 * model to report valid, and moving forward from the last node raises RequestClose instead of
 * moving. A selection change in a current step's route options recalculates the route, and the
 * manager's RouteChanged event is passed on as property change notices.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Input;
using System.Windows.Markup;

namespace Simple.ControlLibrary.Wizard.Models
{
    public class WizardViewModel<WizardBusinessObject> : INotifyPropertyChanged
    {
        #region Fields

        /// <summary>
        /// The single object that all steps share; CancelWizard clears it while RequestClose
        /// listeners run.
        /// </summary>
        WizardBusinessObject _businessObject;
        readonly StepManager<WizardBusinessObject> _stepManager;
        RelayCommand _moveNextCommand;
        RelayCommand _movePreviousCommand;
        RelayCommand _cancelCommand;
        /// <summary>
        /// Written by CancelWizard; the Canceled setter stores only a changed value and raises no
        /// property change notice.
        /// </summary>
        bool _Canceled;

        #endregion // Fields

        #region Constructor

        public WizardViewModel()
        {
            this._stepManager = new StepManager<WizardBusinessObject>();
            // A rebuilt route keeps the current node, so the view hears of it through these notices.
            this._stepManager.RouteChanged += (s, e) => { OnPropertyChanged("CurrentLinkedListStep"); OnPropertyChanged("IsOnLastStep"); };
            // The object is created by reflection, so the type argument needs a public
            // parameterless constructor or construction throws at runtime.
            this._businessObject = Activator.CreateInstance<WizardBusinessObject>();
        }

        public void ProvideSteps(List<CompleteStep<WizardBusinessObject>> steps)
        {
            _stepManager.ProvideSteps(steps);

            // Only the step that is current after the manager takes the list gets its route
            // options wired here; later steps are wired as they become current.
            SubscribeToLinkedListChangingEvents(_stepManager.CurrentLinkedListStep.Value);

            // This loops over the manager's Steps, not the argument list, and gives each of them a
            // back reference to this wizard.
            foreach (var item in _stepManager.Steps)
            {
                item.Steps = this;
            }
        }

        #endregion // Constructor

        #region Properties
        
        public WizardBusinessObject BusinessObject
        {
            get
            {
                return _businessObject;
            }
        }

        public bool Canceled
        {
            get
            {
                return _Canceled;
            }

            set
            {
                if (value != _Canceled)
                {
                    this._Canceled = value;
                }
            }
        }

        /// <summary>
        /// Forwarded to the manager; route option handlers call it with false.
        /// </summary>
        public void RecalculateLists(bool KeepCurrentExclusions = false)
        {
            _stepManager.RecalculateLists(KeepCurrentExclusions);
        }

        public void AddStep(Type StepToAdd)
        {
            _stepManager.AddStep(StepToAdd);
        }

        public void RemoveStep(Type StepToRemove)
        {
            _stepManager.RemoveStep(StepToRemove);
        }
        #endregion // Properties
        #region Commands

        // Cancel Menu Command
        private void CancelWizard()
        {
            // Listeners of RequestClose see Canceled as true and a default BusinessObject.
            // Canceled is set before the event is raised so handlers can read it. A listener that
            // declines the cancel sets Canceled back to false, and the wizard keeps its object.
            var businessObject = _businessObject;
            _businessObject = default(WizardBusinessObject);
            this._Canceled = true;
            this.OnRequestClose();
            if (!this._Canceled) _businessObject = businessObject;
        }

        public ICommand CancelCommand
        {
            get
            {
                if (_cancelCommand == null)
                {
                    // Created on first read and cached, so bindings always get the same command
                    // instance.
                    _cancelCommand = new RelayCommand(param => this.CancelWizard());
                }
                return _cancelCommand;
            }
        }

        public ICommand MovePreviousCommand
        {
            get
            {
                if (_movePreviousCommand == null)
                {
                    _movePreviousCommand =
                        new RelayCommand(
                            param => this.MoveToPreviousStep(),
                            param => this.CanMoveToPreviousStep
                            );
                }
                return _movePreviousCommand;
            }
        }

        bool CanMoveToPreviousStep
        {
            get
            {
                // Previous is null only on the first node of the route, which disables Back there.
                return _stepManager.CurrentLinkedListStep.Previous != null;
            }
        }

        void MoveToPreviousStep()
        {
            if (this.CanMoveToPreviousStep)
            {
                this.CurrentLinkedListStep = _stepManager.CurrentLinkedListStep.Previous;
            }
        }

        public ICommand MoveNextCommand
        {
            get
            {
                if (_moveNextCommand == null)
                {
                    _moveNextCommand =
                        new RelayCommand(
                            param => this.MoveToNextStep(),
                            param => this.CanMoveToNextStep
                            );
                }
                return _moveNextCommand;
            }
        }

        bool CanMoveToNextStep
        {
            get
            {
                LinkedListNode<CompleteStep<WizardBusinessObject>> currentListStep = _stepManager.CurrentLinkedListStep;
                // Validity also gates the move from the last step, so the wizard cannot finish
                // while its final step is invalid.
                return (currentListStep != null && currentListStep.Value.ViewModel.IsValid());
            }
        }

        void MoveToNextStep()
        {
            if (this.CanMoveToNextStep)
            {
                // No next so close wizard
                if (this.CurrentLinkedListStep.Next == null)
                {
                    // The current node stays where it is and Canceled is not touched, so listeners
                    // can tell finishing from CancelWizard.
                    this.OnRequestClose();
                }

                else
                {
                    this.CurrentLinkedListStep = _stepManager.CurrentLinkedListStep.Next;
                    // Only the step being entered is marked visited; the first step is never
                    // marked by this method.
                    CurrentLinkedListStep.Value.Visited = true;
                }
            }
        }
        #endregion // Commands

        #region Provided Steps

        public LinkedListNode<CompleteStep<WizardBusinessObject>> CurrentLinkedListStep
        {
            get
            {
                return _stepManager.CurrentLinkedListStep;
            }
            private set
            {
                // Returning early on the same node avoids duplicate notices and another route
                // option subscription.
                if (value == _stepManager.CurrentLinkedListStep)
                {
                    return;
                }
                if (_stepManager.CurrentLinkedListStep != null)
                {
                    _stepManager.CurrentLinkedListStep.Value.ViewModel.IsCurrentStep = false;
                }

                _stepManager.CurrentLinkedListStep = value;

                if (_stepManager.CurrentLinkedListStep != null)
                {
                    // The CurrentStep IsCurrentStep property is expected to be bound to the UI.
                    _stepManager.CurrentLinkedListStep.Value.ViewModel.IsCurrentStep = true;
                    // Each entry into a step adds a new set of handlers, so a step that has been
                    // entered twice runs RecalculateLists twice for one selection change.
                    SubscribeToLinkedListChangingEvents( _stepManager.CurrentLinkedListStep.Value);
                }

                // Notify bound controls that the current step has changed.
                OnPropertyChanged("CurrentLinkedListStep");
                OnPropertyChanged("IsOnLastStep");

            }
        }

        public void SetCurrentStep(CompleteStep<WizardBusinessObject> NewStep)
        {
            CompleteStep<WizardBusinessObject> lastStep = null;

            // Set to first
            this.CurrentLinkedListStep = this.CurrentLinkedListStep.List.First;


            // Values are compared by reference. The loop restarts from the first node and steps
            // forward until it reaches NewStep or until the node stops changing. For example, on
            // the route A, B, C with B invalid and C as the target, the walk goes to B, fails to
            // move, sees B equal to lastStep, and stops on B. If NewStep is not on the route and
            // every step is valid, the walk reaches the last node and MoveToNextStep then raises
            // RequestClose.
            while ((object)_stepManager.CurrentLinkedListStep.Value != (object)NewStep && (object)_stepManager.CurrentLinkedListStep.Value != (object)lastStep)
            {
                lastStep = _stepManager.CurrentLinkedListStep.Value;
                MoveToNextStep();
            }
        }

        public void ShowStepButtons()
        {
            if (this.CurrentLinkedListStep != null)
            {
                // Go to last and back to current to show buttons
                var currentStep = this.CurrentLinkedListStep;
                // Walking toward the last step marks every step it reaches as visited. It stops on
                // the last node without calling MoveToNextStep there, so RequestClose is not
                // raised. The second call then walks from the first node back to the saved step.
                SetCurrentStep(this.CurrentLinkedListStep.List.Last.Value);
                SetCurrentStep(currentStep.Value);

            }
        }

        private void SubscribeToLinkedListChangingEvents(CompleteStep<WizardBusinessObject> currentStep)
        {
            if (currentStep.ViewModel.RouteOptionGroup != null)
            {
                // Each route option is cast to INotifyPropertyChanged, so an option that does not
                // implement it throws InvalidCastException here.
                currentStep.ViewModel.RouteOptionGroup.Visit(delegate (IRouteOption ro)
                {

                    ((INotifyPropertyChanged)ro).PropertyChanged += delegate (object s, PropertyChangedEventArgs e)
                    {
                        if (e.PropertyName == "IsSelected")
                        {

                            // Any change to IsSelected rebuilds the route, passing false for
                            // KeepCurrentExclusions.
                            RecalculateLists(false);
                        }
                    };
                });
            }
        }
        public bool IsOnLastStep
        {
            get
            {
                // Reads the current node without a null check, so it needs ProvideSteps to have
                // run first.
                return this._stepManager.CurrentLinkedListStep.Next == null;
            }
        }
        public ReadOnlyCollection<CompleteStep<WizardBusinessObject>> Steps
        {
            get
            {
                // Each read builds a new read-only wrapper over the manager's list, so callers see
                // later changes but cannot modify the list through it.
                return new ReadOnlyCollection<CompleteStep<WizardBusinessObject>>(this._stepManager.Steps);
            }
        }
        #endregion

        #region RequestClose [event]

        /// <summary>
        /// Raised when this wizard wants to close.
        /// </summary>
        public event EventHandler RequestClose;

        void OnRequestClose()
        {
            // Copying the delegate first keeps a handler that unsubscribes between the check and
            // the call from causing a null invocation.
            EventHandler handler = this.RequestClose;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }
        #endregion // RequestClose [event]

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Names are passed as strings and must match the property names exactly for bindings to
        /// refresh.
        /// </summary>
        void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }

        #endregion // INotifyPropertyChanged Members
    }
}

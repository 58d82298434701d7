using System;
using System.Collections.Generic;

namespace Simple.ControlLibrary.Wizard
{
    /// <summary>
    /// Holds every step of a wizard and the linked list of the steps on the current route. A step
    /// leaves the route when the selected route option of an earlier step on the route lists its
    /// view type, or when RemoveStep named it; AddStep brings it back over a route option.
    /// </summary>
    public class StepManager<WizardBusinessObject>
    {
        readonly LinkedList<CompleteStep<WizardBusinessObject>> _route = new LinkedList<CompleteStep<WizardBusinessObject>>();
        readonly List<Type> _addedTypes = new List<Type>();
        readonly List<Type> _removedTypes = new List<Type>();

        public List<CompleteStep<WizardBusinessObject>> Steps { get; private set; } = new List<CompleteStep<WizardBusinessObject>>();

        public LinkedListNode<CompleteStep<WizardBusinessObject>> CurrentLinkedListStep { get; set; }

        /// <summary>
        /// Raised after every rebuild of the route, so the wizard can tell its view.
        /// </summary>
        public event EventHandler RouteChanged;

        /// <summary>
        /// Every step starts on the route, in list order; the first one is current.
        /// </summary>
        public void ProvideSteps(List<CompleteStep<WizardBusinessObject>> steps)
        {
            Steps = steps;
            _route.Clear();
            _addedTypes.Clear();
            _removedTypes.Clear();
            foreach (var step in steps)
            {
                _route.AddLast(step);
            }
            CurrentLinkedListStep = _route.First;
        }

        public void AddStep(Type StepToAdd)
        {
            _removedTypes.Remove(StepToAdd);
            if (!_addedTypes.Contains(StepToAdd)) _addedTypes.Add(StepToAdd);
            RecalculateLists(true);
        }

        public void RemoveStep(Type StepToRemove)
        {
            _addedTypes.Remove(StepToRemove);
            if (!_removedTypes.Contains(StepToRemove)) _removedTypes.Add(StepToRemove);
            RecalculateLists(true);
        }

        /// <summary>
        /// Rebuilds the route from the selected route options. Without KeepCurrentExclusions the
        /// steps named by AddStep and RemoveStep are forgotten first. The nodes that stay keep
        /// their identity, and the current step always stays.
        /// </summary>
        public void RecalculateLists(bool KeepCurrentExclusions = false)
        {
            if (!KeepCurrentExclusions)
            {
                _addedTypes.Clear();
                _removedTypes.Clear();
            }

            var skipped = new List<Type>(_removedTypes);
            var node = _route.First;
            foreach (var step in Steps)
            {
                bool onRoute = (CurrentLinkedListStep != null && step == CurrentLinkedListStep.Value)
                    || _addedTypes.Contains(step.ViewType) || !skipped.Contains(step.ViewType);
                if (onRoute && step.ViewModel.RouteOptionGroup?.ViewTypesToSkip != null)
                {
                    skipped.AddRange(step.ViewModel.RouteOptionGroup.ViewTypesToSkip);
                }

                if (node != null && node.Value == step)
                {
                    var next = node.Next;
                    if (!onRoute) _route.Remove(node);
                    node = next;
                }
                else if (onRoute)
                {
                    if (node == null) _route.AddLast(step);
                    else _route.AddBefore(node, step);
                }
            }
            RouteChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}

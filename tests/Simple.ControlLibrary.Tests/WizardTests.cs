/*
 * Drives the generic wizard view model with a job object and stub step view models whose validity
 * a test can switch. Each test fills the shared steps list, mostly through Provide, which builds
 * one step per page type and hands the whole list to the wizard. Route options set on the first
 * step decide which page types stay on the wizard's linked list. The helpers read the current node
 * and the list it belongs to, so assertions compare page types in route order. xUnit builds a new
 * instance for each test, so the wizard and the list start fresh every time.
 */
using Simple.ControlLibrary.Wizard;
using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Xunit;

namespace Simple.ControlLibrary.Tests
{
    /// <summary>
    /// Minimal business object: the wizard creates it, and each step view model is built around it.
    /// </summary>
    public class Job
    {
        public string Name = "job";
    }

    /// <summary>
    /// Only Full carries a Description, so the route test sees "Folder" for Full and the bare
    /// member name "Scan" for Scan.
    /// </summary>
    public enum Route { [Description("Folder")] Full, Scan }

    /// <summary>
    /// Step whose display name is passed in and whose IsValid returns the public Valid field, so a
    /// test can block Next by setting it false.
    /// </summary>
    class StepVM : WizardStepViewModelBase<Job>
    {
        public StepVM(Job job, string name) : base(job) { _name = name; }
        readonly string _name;
        public bool Valid = true;
        public override string DisplayName => _name;
        public override bool IsValid() => Valid;
    }

    /// <summary>
    /// Empty classes used only as distinct view types; a step is found and compared by its view
    /// type.
    /// </summary>
    class Page1 { }
    class Page2 { }
    class Page3 { }
    class Page4 { }

    public class WizardTests
    {
        readonly WizardViewModel<Job> wizard = new WizardViewModel<Job>();
        /// <summary>
        /// Kept after ProvideSteps so tests can reach each step's Visited flag and view model by
        /// index; route tests add a first step by hand before Provide appends the rest.
        /// </summary>
        readonly List<CompleteStep<Job>> steps = new List<CompleteStep<Job>>();

        /// <summary>
        /// Appends one step per type, named after the type, then passes the whole list, so steps
        /// added earlier stay first. Returns this only for chaining.
        /// </summary>
        WizardTests Provide(params Type[] views)
        {
            foreach (var view in views)
                steps.Add(new CompleteStep<Job> { ViewModel = new StepVM(wizard.BusinessObject, view.Name), ViewType = view });
            wizard.ProvideSteps(steps);
            return this;
        }

        StepVM VM(int i) => (StepVM)steps[i].ViewModel;

        /// <summary>
        /// View type of the step the wizard is on.
        /// </summary>
        Type Current => wizard.CurrentLinkedListStep.Value.ViewType;

        /// <summary>
        /// Page types of every node on the current linked list, which holds only the steps the
        /// route keeps.
        /// </summary>
        List<Type> OnRoute => wizard.CurrentLinkedListStep.List.Select(s => s.ViewType).ToList();

        [Fact]
        public void NextAndBackWalkTheStepsAndFinishAsksToClose()
        {
            Provide(typeof(Page1), typeof(Page2), typeof(Page3));
            int closes = 0;
            wizard.RequestClose += (s, e) => closes++;

            // On the first step there is nowhere to go back to, and an invalid step disables Next.
            Assert.False(wizard.MovePreviousCommand.CanExecute(null));
            VM(0).Valid = false;
            Assert.False(wizard.MoveNextCommand.CanExecute(null));
            VM(0).Valid = true;
            // Moving forward marks the new step visited and moves the IsCurrentStep flag from the
            // old step to the new one.
            wizard.MoveNextCommand.Execute(null);
            Assert.Equal(typeof(Page2), Current);
            Assert.True(steps[1].Visited);
            Assert.True(VM(1).IsCurrentStep);
            Assert.False(VM(0).IsCurrentStep);

            wizard.MovePreviousCommand.Execute(null);
            Assert.Equal(typeof(Page1), Current);
            wizard.MoveNextCommand.Execute(null);
            wizard.MoveNextCommand.Execute(null);
            Assert.True(wizard.IsOnLastStep);
            Assert.Equal(0, closes);
            // Next on the last step does not move; it raises RequestClose once, leaves Canceled
            // false and keeps the job. Each step's Steps refers back to the wizard.
            wizard.MoveNextCommand.Execute(null);
            Assert.Equal(1, closes);
            Assert.False(wizard.Canceled);
            Assert.NotNull(wizard.BusinessObject);
            Assert.Same(wizard, steps[2].Steps);
        }

        [Fact]
        public void CancelAsksToCloseAndADeclinedCancelKeepsTheJob()
        {
            Provide(typeof(Page1));
            var job = wizard.BusinessObject;
            bool decline = true;
            // While the handler runs, the wizard already reports Canceled and has dropped the job.
            // Setting Canceled back to false inside the handler declines the cancel and restores
            // the same job object.
            wizard.RequestClose += (s, e) =>
            {
                Assert.True(wizard.Canceled);
                Assert.Null(wizard.BusinessObject);
                if (decline) wizard.Canceled = false;
            };

            wizard.CancelCommand.Execute(null);
            Assert.False(wizard.Canceled);
            Assert.Same(job, wizard.BusinessObject);

            // This time the handler leaves Canceled set, so the cancel stands and the job stays
            // null.
            decline = false;
            wizard.CancelCommand.Execute(null);
            Assert.True(wizard.Canceled);
            Assert.Null(wizard.BusinessObject);
        }

        [Fact]
        public void TheSelectedRouteOptionSkipsItsSteps()
        {
            // Two options with indexes 0 and 1, each naming the one page type it removes from the
            // route.
            var folder = new RouteOptionViewModel<Route>(Route.Full, 0) { ViewTypesToSkip = new List<Type> { typeof(Page2) } };
            var scan = new RouteOptionViewModel<Route>(Route.Scan, 1) { ViewTypesToSkip = new List<Type> { typeof(Page3) } };
            Assert.Equal("Folder", folder.DisplayName);
            Assert.Equal("Scan", scan.DisplayName);
            steps.Add(new CompleteStep<Job> { ViewModel = new StepVM(wizard.BusinessObject, "Input"), ViewType = typeof(Page1) });
            // The option group is set before Provide, so the wizard knows it when the list is
            // built; with no option selected, all four steps stay.
            steps[0].ViewModel.SetRouteOptionGroup(new List<IRouteOption> { folder, scan });
            Provide(typeof(Page2), typeof(Page3), typeof(Page4));
            Assert.Equal(4, OnRoute.Count);
            var notices = new List<string>();
            wizard.PropertyChanged += (s, e) => notices.Add(e.PropertyName);

            // Selecting the folder option drops Page2. Only CurrentLinkedListStep and IsOnLastStep
            // are announced, though Distinct lets either of them be raised more than once.
            folder.IsSelected = true;
            Assert.Equal(new[] { typeof(Page1), typeof(Page3), typeof(Page4) }, OnRoute);
            Assert.Equal(new[] { "CurrentLinkedListStep", "IsOnLastStep" }, notices.Distinct());
            // Page2 is off the route, so Next from Page1 lands on Page3.
            wizard.MoveNextCommand.Execute(null);
            Assert.Equal(typeof(Page3), Current);

            wizard.MovePreviousCommand.Execute(null);
            // Back on Page1, the folder option is cleared before the scan option is set; the route
            // then drops Page3 instead, and the group's selected option yields Scan.
            folder.IsSelected = false;
            scan.IsSelected = true;
            Assert.Equal(new[] { typeof(Page1), typeof(Page2), typeof(Page4) }, OnRoute);
            Assert.Equal(Route.Scan, ((OptionViewModel<Route>)steps[0].ViewModel.RouteOptionGroup.SelectedOption).GetValue());
        }

        [Fact]
        public void AddAndRemoveStepOverrideTheRouteUntilTheListsAreRecalculated()
        {
            // Selected at creation, so the first recalculation already skips Page3.
            var option = new RouteOptionViewModel<Route>(Route.Scan, 0) { ViewTypesToSkip = new List<Type> { typeof(Page3) }, IsSelected = true };
            steps.Add(new CompleteStep<Job> { ViewModel = new StepVM(wizard.BusinessObject, "Input"), ViewType = typeof(Page1) });
            steps[0].ViewModel.SetRouteOptionGroup(new List<IRouteOption> { option });
            Provide(typeof(Page2), typeof(Page3), typeof(Page4));
            // Rebuilds the route from the selected option: Page1, Page2, Page4.
            wizard.RecalculateLists(false);
            Assert.Equal(new[] { typeof(Page1), typeof(Page2), typeof(Page4) }, OnRoute);

            wizard.MoveNextCommand.Execute(null);
            var current = wizard.CurrentLinkedListStep;
            // Adding and removing steps edits the route in place; the current node stays the same
            // object.
            wizard.AddStep(typeof(Page3));
            wizard.RemoveStep(typeof(Page4));
            Assert.Equal(new[] { typeof(Page1), typeof(Page2), typeof(Page3) }, OnRoute);
            Assert.Same(current, wizard.CurrentLinkedListStep);

            // With true, the edits from AddStep and RemoveStep survive; with false, the route goes
            // back to what the option alone gives.
            wizard.RecalculateLists(true);
            Assert.Equal(new[] { typeof(Page1), typeof(Page2), typeof(Page3) }, OnRoute);
            wizard.RecalculateLists(false);
            Assert.Equal(new[] { typeof(Page1), typeof(Page2), typeof(Page4) }, OnRoute);
        }

        [Fact]
        public void ShowStepButtonsVisitsTheStepsUpToTheFirstInvalidOne()
        {
            // Page3 is made invalid and the wizard moves to Page2.
            Provide(typeof(Page1), typeof(Page2), typeof(Page3), typeof(Page4));
            VM(2).Valid = false;
            wizard.MoveNextCommand.Execute(null);

            // The current step stays Page2; the second and the invalid third step are marked
            // visited, while the first and the fourth, after the invalid one, stay unmarked.
            wizard.ShowStepButtons();
            Assert.Equal(typeof(Page2), Current);
            Assert.Equal(new[] { false, true, true, false }, steps.Select(s => s.Visited));
        }
    }
}

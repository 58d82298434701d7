using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Simple.ControlLibrary.Wizard.Views
{
    /// <summary>
    /// Shows a WizardViewModel: the steps of the current route as buttons, the current step's view
    /// (a new ViewType instance whose DataContext is the step's ViewModel) and Back, Next or Finish
    /// and Cancel.
    /// </summary>
    public partial class WizardView : UserControl
    {
        static readonly DependencyProperty CurrentStepProperty = DependencyProperty.Register(
            "CurrentStep", typeof(object), typeof(WizardView),
            new PropertyMetadata((d, e) => ((WizardView)d).ShowStep(e.NewValue as IProvideViewType)));

        public WizardView()
        {
            InitializeComponent();
            SetBinding(CurrentStepProperty, "CurrentLinkedListStep.Value");
            // A rebuilt route keeps the current step, so the step list is refreshed on the notice.
            DataContextChanged += (s, e) =>
            {
                if (e.NewValue is INotifyPropertyChanged model)
                    model.PropertyChanged += (o, a) => { if (a.PropertyName == "CurrentLinkedListStep") StepList.Items.Refresh(); };
            };
        }

        void ShowStep(IProvideViewType step)
        {
            StepList.Items.Refresh();
            if (step == null)
            {
                StepHost.Content = null;
                return;
            }
            var view = (FrameworkElement)Activator.CreateInstance(step.ViewType);
            view.SetBinding(DataContextProperty, new Binding("ViewModel") { Source = step });
            StepHost.Content = view;
        }

        // SetCurrentStep walks from the first step to the one clicked.
        void Step_Click(object sender, RoutedEventArgs e)
        {
            DataContext.GetType().GetMethod("SetCurrentStep").Invoke(DataContext, new[] { ((FrameworkElement)sender).DataContext });
        }
    }
}

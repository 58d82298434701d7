using System;
using System.Collections.Generic;
using System.Windows;
using Simple.ControlLibrary.Wizard;
using Simple.ControlLibrary.Wizard.Models;
using Simple.ControlLibrary.Wizard.Views;
using Simple.FileFunctions;

namespace Simple.Wizard
{
    /// <summary>
    /// The setup wizard: asks for the admin password when one is set, then shows the steps over
    /// one UserSettings, which Finish saves or CleanUp drops when the wizard closes.
    /// </summary>
    public partial class MainWindow : Window
    {
        // Cancel hands RequestClose a wizard without its business object, so it is kept here.
        private readonly UserSettings settings;

        public MainWindow()
        {
            InitializeComponent();
            var model = new WizardViewModel<UserSettings>();
            settings = model.BusinessObject;
            Title = Reg32.GetOEMName("JalnoNix") + " Setup Wizard";

            if (!string.IsNullOrEmpty(settings.AdminPW) && new WizardPassword(settings.AdminPW).ShowDialog() != true)
            {
                // A window that is closed before it is shown can't be shown, so it closes once loaded.
                Loaded += delegate { Close(); };
                return;
            }

            model.ProvideSteps(new List<CompleteStep<UserSettings>>
            {
                new CompleteStep<UserSettings> { ViewModel = new WizardPage1VM(settings), ViewType = typeof(WizardPage1), Visited = true },
                new CompleteStep<UserSettings> { ViewModel = new WizardRegisterVM(settings), ViewType = typeof(WizardRegister) },
                new CompleteStep<UserSettings> { ViewModel = new WizardServerVM(settings), ViewType = typeof(WizardServer) },
                new CompleteStep<UserSettings> { ViewModel = new WizardSharePointVM(settings), ViewType = typeof(WizardSharePoint) },
                new CompleteStep<UserSettings> { ViewModel = new WizardFoldersVM(settings), ViewType = typeof(WizardFolders) },
                new CompleteStep<UserSettings> { ViewModel = new WizardDefaultConfigVM(settings), ViewType = typeof(WizardDefaultConfig) },
                new CompleteStep<UserSettings> { ViewModel = new WizardFinereaderVM(settings), ViewType = typeof(WizardFinereader) },
                new CompleteStep<UserSettings> { ViewModel = new WizardFileAssociationVM(settings), ViewType = typeof(WizardFileAssociation) },
                new CompleteStep<UserSettings> { ViewModel = new WizardSecurityVM(settings), ViewType = typeof(WizardSecurity) },
                new CompleteStep<UserSettings> { ViewModel = new WizardDownloadVM(settings), ViewType = typeof(WizardDownload) },
            });
            model.RequestClose += ExitWizard;
            wizardHost.Children.Add(new WizardView { DataContext = model, Width = 700, Height = 520 });
        }

        private void ExitWizard(object sender, EventArgs e)
        {
            if (((WizardViewModel<UserSettings>)sender).Canceled)
                settings.CleanUp();
            else
                settings.Finish();
            Close();
        }
    }
}

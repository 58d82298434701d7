/*
 * Holds the automatic processing step. WizardServerVM titles it and always reports valid. The
 * WizardServer control shows instructions and can start the service configuration program.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Diagnostics;


using Simple.ControlLibrary.Wizard.Models;


namespace Simple.Wizard
{
    public class WizardServerVM : WizardStepViewModelBase<UserSettings>
    {
        public WizardServerVM(UserSettings u)
            : base(u)
        {
        }

        public override string DisplayName
        {
            get
            {
                return "Automatic Processing"; ;
            }
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        public override bool IsValid()
        {
            return true;
        }
    }

    public partial class WizardServer : UserControl
    {
        public WizardServer()
        {
            InitializeComponent();
            Instructions.Text = "Use server processing to process files automatically in the background. Any job that does not have manual steps can be run as a service. A Server license is required after the trial period."; ;
        }
        /// <summary>
        /// Looks for JalnoNixServiceConfig.exe first relative to the current working directory,
        /// then under the Program Files folder reported for this process, then at a fixed x86
        /// Program Files path. If none exists, the click does nothing.
        /// </summary>
        private void OpenServer_Click(object sender, RoutedEventArgs e)
        {
            string oServerApp="JalnoNixServiceConfig.exe";
            if (!File.Exists(oServerApp)) oServerApp= Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "JalnoNix\\JalnoNixServiceConfig.exe");
            if (!File.Exists(oServerApp)) oServerApp="c:\\Program Files (x86)\\JalnoNix\\JalnoNixServiceConfig.exe";
            // Started as a separate process; the wizard does not wait for it to exit.
            if (File.Exists(oServerApp)) Process.Start(oServerApp);
        }

    }
}

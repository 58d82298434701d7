using System.Windows;
using System.Windows.Controls;
using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    /// <summary>
    /// View model for the security step: the admin password, its confirmation and the security
    /// settings that Finish writes. The step is valid while the two passwords match.
    /// </summary>
    public class WizardSecurityVM : WizardStepViewModelBase<UserSettings>
    {
        private bool _PasswordMatching;

        public WizardSecurityVM(UserSettings u)
            : base(u)
        {
            _PasswordMatching = BusinessObject.IsPasswordMatching();
        }

        public override string DisplayName
        {
            get { return "Security"; }
        }

        public override bool IsValid()
        {
            return _PasswordMatching;
        }

        public void SetPassword(string password, string confirm)
        {
            BusinessObject.AdminPW = password;
            BusinessObject.AdminPWConfirm = confirm;
            _PasswordMatching = BusinessObject.IsPasswordMatching();
        }
    }

    public partial class WizardSecurity : UserControl
    {
        public WizardSecurity()
        {
            InitializeComponent();
        }

        // A PasswordBox can't be bound, so both boxes are handed on at each change.
        private void Password_Changed(object sender, RoutedEventArgs e)
        {
            ((WizardSecurityVM)DataContext).SetPassword(adminPW.Password, adminPWConfirm.Password);
        }
    }
}

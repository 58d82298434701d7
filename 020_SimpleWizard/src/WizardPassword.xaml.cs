/*
 * Dialog that asks for an administrator password and closes with DialogResult true only when the
 * entry matches the password given to the constructor.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media.Imaging;

namespace Simple.Wizard
{
    public partial class WizardPassword : Window
    {
        /// <summary>
        /// Stays empty when the parameterless constructor is used, so an empty entry then matches.
        /// </summary>
        private string adminPassword = string.Empty;

        public WizardPassword()
        {
            InitializeComponent();
            if (passwordWizard.Focusable) passwordWizard.Focus();
            // Uses logo.ico from the base directory as the window icon when present; any failure
            // to load it is ignored and the default icon stays.
            try
            {
                if (File.Exists(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico")))
                {
                    Uri iconUri = new Uri(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico"));
                    this.Icon = BitmapFrame.Create(iconUri);
                }
            }
            catch
            {
            }
        }

        public WizardPassword(string AdminPassword) :
            this()
        {
            adminPassword = AdminPassword;
        }
 
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Case-sensitive, culture-aware comparison; a wrong entry shows a message and leaves
            // the window open for another try.
            if (string.Compare(adminPassword, passwordWizard.Password, false) == 0)
            {
                this.DialogResult = true;
                this.Close();
            }
            else
            {
                result.Content = "Wrong password!";
            }
        }
    }
}

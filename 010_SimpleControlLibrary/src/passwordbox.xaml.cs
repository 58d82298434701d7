/*
 * Modal password prompt that follows the same flow as the text prompt but uses a password box, so
 * DialogAnswer reads and writes its Password property as a plain string.
 */
using Simple.FileFunctions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Simple.ControlLibrary
{
    /// <summary>
    /// Interaction logic for passwordbox.xaml
    /// </summary>
    public partial class PasswordInput : Window
    {
        public PasswordInput(string MessageText, string DefaultValue, Window Owner = null)
        {
            InitializeComponent();
            DialogMessage.Content = MessageText;
            DialogText.Password = DefaultValue;
            if (Owner != null)
                this.Owner = Owner;
            else
                this.Owner = Dialogs.GetCurrentWindow();
            // Focus starts in the password field so the user can type at once.
            FocusManager.SetFocusedElement(this, DialogText);
        }

        public string DialogAnswer
        {
            get { return DialogText.Password; }
            set { DialogText.Password = value; }
        }

        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // ShowDialog returns this true to the caller, marking the entered password as
            // accepted.
            this.DialogResult = true;
            this.Close();
        }
    }
}

/*
 * Modal text prompt: the constructor fills the message label and text box, picks an owner and
 * focuses the text box, and after OK sets DialogResult to true the caller reads DialogAnswer.
 */
using Simple.FileFunctions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Simple.ControlLibrary
{
    /// <summary>
    /// Interaction logic for inputbox.xaml
    /// </summary>
    public partial class InputBox : Window
    {
        public InputBox(string MessageText, string DefaultValue, Window Owner=null)
        {
            InitializeComponent();
            DialogMessage.Content = MessageText;
            DialogText.Text = DefaultValue;
            // With no owner passed, the window returned by Dialogs.GetCurrentWindow becomes the
            // owner instead.
            if (Owner != null)
                this.Owner = Owner;
            else
                this.Owner = Dialogs.GetCurrentWindow();
            FocusManager.SetFocusedElement(this, DialogText);
        }

        public string DialogAnswer
        {
            get { return DialogText.Text; }
            set { DialogText.Text = value; }
        }

        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // ShowDialog hands this true back to the caller, marking the typed answer as accepted.
            this.DialogResult = true;
            this.Close();
        }
    }
}

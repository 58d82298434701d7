/*
 * Builds the wizard's first page: after loading its markup, it fills Instructions with a welcome
 * sentence naming the product returned by Reg32.GetOEMName, then three bullet lines on when to
 * pick Basic, Advanced or Download.
 */
using System.Windows;
using System.Windows.Controls;
using Simple.ControlLibrary.Wizard;
using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    /// <summary>
    /// Interaction logic for WizardPage1.xaml
    /// </summary>
    public partial class WizardPage1 : UserControl
    {
        public WizardPage1()
        {
            InitializeComponent();
            var prodName = Simple.FileFunctions.Reg32.GetOEMName("JalnoNix");

            Instructions.Text = "The setup wizard will help you complete the configuration of " + prodName + " on this computer.";
            Instructions.Text += "\r\n\r\n* Select Basic for desktop installations. \r\n* Choose Advanced for network or server configurations.\r\n* Use Download if you have a custom settings file URL.";
        }
    }
}

/*
 * Code-behind for the first wizard page, which builds its instruction text from the application
 * name. For one specific name it also relabels the integrated-mode row, and hides its combo box
 * after selecting the first entry.
 */
using Simple.ControlLibrary.Wizard.Models;
using Simple.FileFunctions;
using System;
using System.Windows.Controls;
using System.Windows;
using System.Text;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for WizardPage1.xaml
    /// </summary>
    public partial class WizardPage1 : UserControl
    {
        public WizardPage1()
        {
            this.InitializeComponent();

            string appName = Reg32.GetOEMName("JalnoNix");

            // Only this name changes the page layout; any other name leaves the XAML defaults in
            // place.
            if (appName == "EasyIndex")
            {
                this.TextBlock_Integrated.Text = "Document Type Configuration";
                this.ComboBox_Integrated.SelectedIndex = 0;
                this.ComboBox_Integrated.Visibility = System.Windows.Visibility.Collapsed;
            }

            StringBuilder sb = new StringBuilder();
            sb.AppendLine(appName + " uses job configuration files that define input, processing and export settings for a batch. The wizard will guide you through the configuration process");

            this.Instructions.Text = sb.ToString();
        }
    }
}

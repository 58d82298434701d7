/*
 * Dialog for PDF bookmark settings that binds directly to the Index object passed in. It reports
 * its outcome through DialogResult: OK sets true and Cancel sets false, and both close the window.
 */
using System.Windows;
using Simple.FileFunctions;
using System;
using System.Windows.Input;
using System.CodeDom.Compiler;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for PDFbookmarkDialog.xaml
    /// </summary>
    public partial class PDFBookmarkDialog : Window
    {
        public PDFBookmarkDialog(Index IndexSettings)
        {
            InitializeComponent();

            // Borrows the main window's icon; any exception, such as no main window yet, is
            // swallowed, and the finally block still sets the DataContext.
            try { this.Icon = Application.Current.MainWindow.Icon; }
            catch { }
            finally { this.DataContext = IndexSettings; }
        }

        public ICommand OKCommand
        {
            get
            {
                // Each read of the property builds a new command object, and both commands can
                // always execute.
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        this.DialogResult = true;
                        this.Close();
                    }
                };
            }
        }
        public ICommand CancelCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        this.DialogResult = false;
                        this.Close();
                    }
                };
            }
        }
    }
}

/*
 * Dialog that edits a bit-flag trim value through twelve check boxes, each named after the power
 * of two it stands for (1 through 1024, plus 16384). The constructor spreads the incoming value
 * across the boxes. OK adds the checked weights back together into the public TrimValue field and
 * returns DialogResult true. Cancel returns false and leaves TrimValue untouched.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Simple.FileFunctions;
using System.CodeDom.Compiler;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// Interaction logic for SpaceTrimDialog.xaml
    /// </summary>
    public partial class SpaceTrimDialog : Window
    {
        /// <summary>
        /// Stays 0 until OK runs, because the constructor parameter of the same name only sets the
        /// check boxes; read it after DialogResult is true.
        /// </summary>
        public int TrimValue = 0;
        public SpaceTrimDialog(int TrimValue)
        {
            this.InitializeComponent();
            
            // An exception while setting the boxes is swallowed, leaving the boxes checked so far
            // as they are.
            try
            {
                SetTrimValue(TrimValue);
            }
            catch
            {

            }
        }

        private int GetTrimValue()
        {
            int Value = 0;
            // Each checked box adds its weight; c1, c4 and c1024 checked give 1029.
            if (c1.IsChecked == true) { Value += 1; }
            if (c2.IsChecked == true) { Value += 2; }
            if (c4.IsChecked == true) { Value += 4; }
            if (c8.IsChecked == true) { Value += 8; }
            if (c16.IsChecked == true) { Value += 16; }
            if (c32.IsChecked == true) { Value += 32; }
            if (c64.IsChecked == true) { Value += 64; }
            if (c128.IsChecked == true) { Value += 128; }
            if (c256.IsChecked == true) { Value += 256; }
            if (c512.IsChecked == true) { Value += 512; }
            if (c1024.IsChecked == true) { Value += 1024; }
            if (c16384.IsChecked == true) { Value += 16384; }
            return Value;
        }
        private void SetTrimValue(int val)
        {
            // Works from the largest weight down, subtracting each one that fits; 1029 checks
            // c1024, then c4, then c1. It only checks boxes, never unchecks them, and zero or a
            // negative value checks nothing.
            if (val >= 16384) { this.c16384.IsChecked = true; val -= 16384; }
            if (val >= 1024) { this.c1024.IsChecked = true; val -= 1024; }
            if (val >= 512) { this.c512.IsChecked = true; val -= 512; }
            if (val >= 256) { this.c256.IsChecked = true; val -= 256; }
            if (val >= 128) { this.c128.IsChecked = true; val -= 128; }
            if (val >= 64) { this.c64.IsChecked = true; val -= 64; }
            if (val >= 32) { this.c32.IsChecked = true; val -= 32; }
            if (val >= 16) { this.c16.IsChecked = true; val -= 16; }
            if (val >= 8) { this.c8.IsChecked = true; val -= 8; }
            if (val >= 4) { this.c4.IsChecked = true; val -= 4; }
            if (val >= 2) { this.c2.IsChecked = true; val -= 2; }
            if (val >= 1) { this.c1.IsChecked = true; val -= 1; }
        }
        public ICommand OKCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {

                        // The value is rebuilt from the boxes before DialogResult is set, so the
                        // caller sees it once ShowDialog returns.
                        this.TrimValue = GetTrimValue();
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

namespace Simple.ControlLibrary.DatabaseControl
{
    /// <summary>
    /// Interaction logic for DatabaseLogin.xaml
    /// </summary>
    public partial class DatabaseLogin : DatabaseBase
    {
        /// <summary>
        /// Username and Password bound in the XAML update on every keystroke, so the owning control
        /// always reads current values.
        /// </summary>
        public DatabaseLogin()
        {
            InitializeComponent();
        }
    }
}

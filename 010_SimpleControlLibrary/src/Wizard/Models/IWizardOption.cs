namespace Simple.ControlLibrary.Wizard.Models
{
    /// <summary>
    /// Displays items in ListView may have more to it down the road
    /// </summary>
    public interface IWizardOption
    {
        /// <summary>
        /// Read-only here, unlike IRouteOption.IsSelected, which also has a setter.
        /// </summary>
        bool IsSelected { get; }
        /// <summary>
        /// Object to display to user in a ListView
        /// </summary>
        string DisplayName { get; }
    }
}

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Mode in which the data-source wizard is opened.
    /// </summary>
    public enum ESCSWizardMode
    {
        scsAddingNew,
        scsEditExisting
    }
}

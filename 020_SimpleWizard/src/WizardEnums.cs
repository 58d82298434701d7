namespace Simple.Wizard
{
    /// <summary>The route picked on the first page.</summary>
    public enum WizardType { Basic, Advanced, Download }

    /// <summary>The products the download manager fetches.</summary>
    public enum SimpleProduct { SimpleEndex, SimpleExport, SimpleSend, SimpleView, SimpleCoversheet, SimpleQB }

    /// <summary>Shown by name as the state of a download.</summary>
    public enum DownloadStatus { Ready, Downloading, Cancelled, Unzipping, Installing, Completed }

    /// <summary>A licence read nowhere stays Invalid; only a granted licence is Activated.</summary>
    public enum LicenseStatus { Invalid, Expired, Transferred, Trial, Activated }
}

using System.Windows.Forms;

using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Data-source service that the layout designer host offers to the coversheet components:
    /// the names of the data sources a connection can use, and the wizard that configures a
    /// binding source. The host program implements it and hands it in through its site.
    /// </summary>
    public interface IDataSourceProviderService
    {
        /// <summary>
        /// Returns the names of the data sources that the specified connection can use.
        /// </summary>
        string[] GetDataSourcesNames(CDataSourceConnection connection);

        /// <summary>
        /// Shows the data-source wizard for the binding source; <c>false</c> when the user
        /// cancels it.
        /// </summary>
        bool InvokeConfigureDataSource(Form owner, FormStartPosition startPosition, CBindingSource bindingSource, ESCSWizardMode mode);
    }
}

/*
 * Design-time behaviour for a CBindingSource component. A new component is configured at once
 * through the data source wizard and is removed again if the wizard does not succeed. Two designer
 * verbs reopen the wizard for editing or delete the component. Before deleting, it scans the
 * designer container for CCustomizedUserControl instances bound to this source and, if it finds
 * one, asks the user to confirm. The source's connection is reported as its associated component.
 */
namespace SimpleCoversheet.ControlsDesigners
{
  using System;
  using System.Collections;
  using System.ComponentModel;
  using System.ComponentModel.Design;
  using System.Windows.Forms;
  using System.Security.Permissions;

  using SimpleCoverSheet;

  using SimpleCoversheet.Controls;
  using SimpleCoversheet.Controls.Localization;
  using System.Windows.Forms.Design;

  using SimpleCoverSheet.Designer.Services;

  [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
  public class CBindingSourceDesigner : ComponentDesigner
  {
        /// <summary>
        /// Built once in the constructor and returned unchanged by Verbs: first the wizard verb,
        /// then the delete verb.
        /// </summary>
        DesignerVerbCollection m_Verbs;

        public override DesignerVerbCollection Verbs
        {
            get
            {
                return m_Verbs;
            }
        }

    /// <summary>
    /// When a connection is set, designer operations on associated components see only that
    /// connection; otherwise the base list is returned.
    /// </summary>
    public override ICollection AssociatedComponents
    {
      get
      {
        CBindingSource bindingSource = Component as CBindingSource;
        if (bindingSource.Connection != null)
        {
          return new CDataSourceConnection[] { bindingSource.Connection };
        }
        return base.AssociatedComponents;
      }
    }

    public CBindingSourceDesigner() 
    {
        m_Verbs = new DesignerVerbCollection();
        m_Verbs.Add(new DesignerVerb(ControlsLocalizer.CBindingSourceDesigner_CBindingSourceDesignerWizard, new EventHandler(DesignDatasourceConnection)));
        m_Verbs.Add(new DesignerVerb(ControlsLocalizer.CBindingSourceDesigner_DeleteBindingSource, new EventHandler(RemoveBindingSource)));
    }

    /// <summary>
    /// Runs the wizard in adding-new mode. If it returns false (cancelled, no provider service, or
    /// an exception), the newly created component is destroyed, provided a designer host is
    /// available.
    /// </summary>
    public override void InitializeNewComponent(IDictionary defaultValues) 
    {
        bool isOk = ShowDatasourceConnectionWizard(ESCSWizardMode.scsAddingNew);
        if (!isOk)
        {
            IDesignerHost designerHost = this.GetService(typeof(IDesignerHost)) as IDesignerHost;
            if (designerHost != null)
                designerHost.DestroyComponent(this.Component);
        }
    }

    public void RemoveBindingSource(object sender, EventArgs e)
    {
      if (this.Component != null)
      {
        IDesignerHost designerHost = this.GetService(typeof(IDesignerHost)) as IDesignerHost;
        if (designerHost != null)
        {
          // The component is destroyed only if no bound control is found or the user answers Yes.
          CBindingSource bindingSource = (CBindingSource)Component;
          bool canDelete = CheckCanDeleteDataSource(designerHost, bindingSource);

          if (canDelete)
          {
            designerHost.DestroyComponent(this.Component);
          }
        }
      }
    }

    private void DesignDatasourceConnection(Object sender, EventArgs e)
    {
      ShowDatasourceConnectionWizard(ESCSWizardMode.scsEditExisting);
    }

    /// <summary>
    /// Returns false unless the provider service exists and its wizard reports success; the dialog
    /// is owned by the form that contains the parent component. Any exception is wrapped with a
    /// localized message, passed to ExceptionProcessor, and also yields false.
    /// </summary>
    private bool ShowDatasourceConnectionWizard(ESCSWizardMode mode)
    {
      bool isOk = false;
      try
      {
        IDataSourceProviderService dataSourceProviderService = GetService(typeof(IDataSourceProviderService)) as IDataSourceProviderService;

        if (dataSourceProviderService != null)
        {
          Control owner = this.ParentComponent as Control;
          isOk = dataSourceProviderService.InvokeConfigureDataSource(owner.FindForm(), FormStartPosition.CenterParent, (CBindingSource)Component, mode);
        }
      }
      catch (Exception err)
      {
        SimpleCoversheet.Controls.Utils.ExceptionProcessor.Process(new ApplicationException(ControlsLocalizer.Error_UnexpectedErrorOccured, err));
      }
      return isOk;
    }

    private bool CheckCanDeleteDataSource(IDesignerHost designerHost, CBindingSource bindingSource)
    {
      if (bindingSource == null)
        throw new ArgumentNullException(string.Format(ControlsLocalizer.Error_InputParameterCouldNotBeNull, "bindingSource"));
      if (designerHost == null)
        throw new ArgumentNullException(string.Format(ControlsLocalizer.Error_InputParameterCouldNotBeNull, "designerHost"));

      bool canDelete = true;
      bool isActualConnectorFound = false;

      // Stops at the first control whose DataSource is this binding source, so the question is
      // asked at most once, however many controls are bound.
      foreach (Component component in designerHost.Container.Components)
      {
        CCustomizedUserControl control = component as CCustomizedUserControl;
        if (control != null && control.DataSource == bindingSource)
        {
          isActualConnectorFound = true;
          break;
        }
      }
      if (isActualConnectorFound)
      {
        //show question
        DialogResult result = MessageBox.Show(string.Format(ControlsLocalizer.SomeCoversheetElementsAreConnectedToThis, bindingSource.Name, Environment.NewLine),
          ControlsLocalizer.ApplicationCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        if (result != DialogResult.Yes)
          canDelete = false;
      }
      return canDelete;
    }
  }
}

/*
 * Step view model for the SQL page; the step counts as valid only once Source holds non-blank
 * text.
 */
using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Settings.Wizard;

using System;
using System.ComponentModel;

internal class DatasourceSqlVM : WizardStepViewModelBase<DatasourceSettings>
{
    public override string DisplayName => $"SQL Server";

    public DatasourceSqlVM(DatasourceSettings u)
        : base(u)
    {
        IsCurrentStep = true;
    }

    public override bool IsValid()
    {
        // A Source of "  " trims to length zero and fails; Table is not checked.
        if (BusinessObject.Source.Trim().Length > 0)
            return true;
        else
            return false;
    }

	protected override void OnPropertyChanged(string propertyName)
	{
		base.OnPropertyChanged(propertyName);
	}
}

using Simple.ControlLibrary.Wizard.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Simple.Settings.Wizard;

using System.ComponentModel;

/// <summary>
/// This is the first wizard step. It picks the data source type and stores the chosen value on
/// BusinessObject.SourceType.
/// </summary>
internal class DatasourcePage1VM : WizardStepViewModelBase<DatasourceSettings>
{
    #region Provide all of the available options

    // once we have the business object and load up all the OPTION values we can show the options off our (delegated) property
    public RouteOptionGroupViewModel<DatasourceType> WizardTypes
    {
        get
        {
            // The options are built once and then reused. A later change to ShowDefault does not
            // change the list.
            if (_WizardTypes == null)
            {
                CreateOptions();
            }
            return _WizardTypes;
        }
    }

    private void CreateOptions()
    {
        // use 1:Many
        var opts = new List<RouteOptionViewModel<DatasourceType>>();

        // Each type skips the pages of the other types, so only its own detail page is shown.
        // Default Settings skips every source page.
        opts.Add(new RouteOptionViewModel<DatasourceType>(DatasourceType.SQLDatabase, 0)
        {
            ViewTypesToSkip = new List<System.Type>() { typeof(DatasourceAccess), typeof(DatasourceDsn) }
        });
        opts.Add(new RouteOptionViewModel<DatasourceType>(DatasourceType.FileDatabase, 1)
        {
            ViewTypesToSkip = new List<System.Type>() { typeof(DatasourceSql), typeof(DatasourceDsn) }
        });
        opts.Add(new RouteOptionViewModel<DatasourceType>(DatasourceType.ODBCDatabase, 2)
        {
            ViewTypesToSkip = new List<System.Type>() { typeof(DatasourceSql), typeof(DatasourceAccess) }
        });
        // Default Settings appears only when the window was opened without AutofillConfig.
        if (this.BusinessObject.ShowDefault)
        {
            opts.Add(new RouteOptionViewModel<DatasourceType>(DatasourceType.DefaultSettings, 3)
            {
                ViewTypesToSkip = new List<System.Type>() { typeof(DatasourceSql), typeof(DatasourceAccess), typeof(DatasourceDsn) }
            });
        }

        // we are using the "option" changed event to store the selected source type on our business object
        foreach (var r in opts)
        {
            // This handler runs for every property change, not only for selection changes.
            r.PropertyChanged += OptionChanged;
        }

        // all the option concepts rely on non-generic interfaces as we do not have access to the TViewModel or TModel type
        // they are used in type-safe activities throughout this class, but we need this little bit of casting.
        var correctCollection = new List<IRouteOption>();
        // The group needs the non-generic IRouteOption, so each option is copied across as that
        // interface.
        for (int i = 0; i < opts.Count; i++)
        {
            correctCollection.Add(opts[i]);
        }

        // set the collection of options so they show on the view
        this.SetRouteOptionGroup(correctCollection);

        // our label can be anything we want.
        const string labelText = "Select Data Source Type";
        // everything else is templated generically - note ReadOnlyCollection is just IList<> without Add & Remove members
        this._WizardTypes = new RouteOptionGroupViewModel<DatasourceType>(labelText)
        {
            RouteOptionViewModels = new ReadOnlyCollection<RouteOptionViewModel<DatasourceType>>(opts)
        };
    }

    // this event handles changes on the nested options - since they bind as normal and recieve update events we just need to do toggle the "IsValid" flag
    private void OptionChanged(object sender, PropertyChangedEventArgs e)
    {
        var opt = sender as OptionViewModel<DatasourceType>;
        // Only a selection has any effect. Deselecting an option changes nothing, so the last
        // selected type stays stored.
        if (opt.IsSelected)
        {
            _OptionSelected = true;
            // when any option is select, save the top level property
            this.BusinessObject.SourceType = opt.GetValue();
        }
    }

    #endregion Provide all of the available options

    // cache the delegated property of options
    private RouteOptionGroupViewModel<DatasourceType> _WizardTypes;

    public DatasourcePage1VM(DatasourceSettings bo)
        : base(bo)
    {
        this.IsCurrentStep = true;
    }

    public override string DisplayName => $"Data Source";

    protected override void OnPropertyChanged(string propertyName)
    {
        base.OnPropertyChanged(propertyName);
    }

    /// <summary>
    /// The step becomes valid after the first selection and never becomes invalid again, because
    /// _OptionSelected is never cleared.
    /// </summary>
    public override bool IsValid()
    {
        return _OptionSelected;
    }

    private bool _OptionSelected;
}

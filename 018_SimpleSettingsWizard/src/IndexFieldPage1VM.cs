/*
 * View model for the field-type step. It lazily builds one route option per FieldType; each option
 * lists the later wizard views to skip for that type. Reading WizardTypes triggers CreateOptions
 * the first time. That method subscribes OptionChanged to every option, registers them through
 * SetRouteOptionGroup and wraps them in a read-only group. In edit mode, the option whose display
 * name matches the stored field type is preselected. Any option that turns selected writes its
 * display name into IndexField.Type and marks the step valid.
 */
using Simple.ControlLibrary.Wizard.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
namespace Simple.Settings.Wizard
{
    internal class IndexFieldPage1VM : WizardStepViewModelBase<IndexFieldSettings>
    {
        /// <summary>
        /// Only ever set to true, so once any option has been selected IsValid stays true for the
        /// life of this view model.
        /// </summary>
        private bool _OptionSelected;
        private RouteOptionGroupViewModel<FieldType> _WizardTypes;
        /// <summary>
        /// The same list backs both the registered route group and the read-only collection in
        /// WizardTypes.
        /// </summary>
        private List<RouteOptionViewModel<FieldType>> options;

        public IndexFieldPage1VM(IndexFieldSettings a) : base(a) { IsCurrentStep = false; }
        public override string DisplayName { get { return "Field Types"; } }

        protected override void OnPropertyChanged(string propertyName) { base.OnPropertyChanged(propertyName); }

        public override bool IsValid() { return _OptionSelected; }

        public RouteOptionGroupViewModel<FieldType> WizardTypes { get { if (_WizardTypes == null) CreateOptions(); return _WizardTypes; } }

        private void CreateOptions()
        {
            options = new List<RouteOptionViewModel<FieldType>>();
            // The second argument matches the option's position in this list. ViewTypesToSkip
            // names the step views to skip when this type is chosen; RICH, for example, skips the
            // zones and dictionary steps.
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.RICH, 0) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldZones), typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.RICHFIXED, 1) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldZones), typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.BARCODE, 2) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.LOOKUP, 3) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.OPTICALMARK, 4) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldDict), typeof(Settings.Wizard.IndexFieldTemplate), typeof(Settings.Wizard.IndexFieldZones) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.CODELINE, 5) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldZones), typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.KEYED, 6) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldTemplate) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.KEYEDFIXED, 7) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldDict) } });
            // An empty skip list means no view is skipped; BARCODE and OCR are set up the same
            // way.
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.REPLICATOR, 8) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.MULTILINE, 9) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.ICR, 10) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldDict) } });
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.OCR, 11) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { } });
            // SSN has the longest skip list: IndexFieldPage2, dictionary, template and zones.
            options.Add(new RouteOptionViewModel<FieldType>(FieldType.SSN, 12) { ViewTypesToSkip = new System.Collections.Generic.List<System.Type>() { typeof(Settings.Wizard.IndexFieldPage2), typeof(Settings.Wizard.IndexFieldDict), typeof(IndexFieldTemplate), typeof(IndexFieldZones) } });
            foreach (var option in options)
            {
                // Handlers are attached before the edit-mode loop below, so a preselection there
                // that raises PropertyChanged also runs OptionChanged.
                option.PropertyChanged += OptionChanged;
            }
            // SetRouteOptionGroup takes IRouteOption, so the typed options are copied into a list
            // of that interface type.
            var routeOptions = new List<IRouteOption>();
            for (var i = 0; i < options.Count; i++) routeOptions.Add(options[i]);
            SetRouteOptionGroup(routeOptions);
            var displayName = "Select Index Field Type";
            this._WizardTypes = new RouteOptionGroupViewModel<FieldType>(displayName)
                { RouteOptionViewModels = new ReadOnlyCollection<RouteOptionViewModel<FieldType>>(options) };
            if (this.BusinessObject.IsEditMode)
            {
                foreach (var item in options)
                {
                    // Both sides are lowercased, so a stored type differing only in letter case
                    // from an option's display name still selects it; every other option is
                    // explicitly deselected.
                    if (BusinessObject.IndexField.Type.ToLower() == item.DisplayName.ToLower())
                    {
                        item.IsSelected = true;
                    }
                    else
                    {
                        item.IsSelected = false;
                    }
                }
            }


        }


        private void OptionChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a change that leaves an option selected updates the field type; deselections
            // are ignored, so the last option turned on decides IndexField.Type.
            var option = sender as OptionViewModel<FieldType>;
            if (option.IsSelected)
            {
                _OptionSelected = true;
                this.BusinessObject.IndexField.Type = option.DisplayName;

            }
        }
    }
}

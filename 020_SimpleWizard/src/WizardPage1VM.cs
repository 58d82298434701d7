using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
    /// <summary>
    /// First step: Basic, Advanced or Download. The choice is stored in WizType and decides which
    /// steps the route skips; the step stays invalid until one is chosen.
    /// </summary>
    public class WizardPage1VM : WizardStepViewModelBase<UserSettings>
    {
        private bool _OptionSelected;

        public WizardPage1VM(UserSettings u)
            : base(u)
        {
            IsCurrentStep = true;
            var options = new List<RouteOptionViewModel<WizardType>>
            {
                // Basic is a desktop install: no server or SharePoint pages.
                new RouteOptionViewModel<WizardType>(WizardType.Basic, 0) { ViewTypesToSkip = new List<Type> { typeof(WizardServer), typeof(WizardSharePoint), typeof(WizardDownload) } },
                new RouteOptionViewModel<WizardType>(WizardType.Advanced, 1) { ViewTypesToSkip = new List<Type> { typeof(WizardDownload) } },
                // Download only fetches and runs a settings file; Finish then saves nothing else.
                new RouteOptionViewModel<WizardType>(WizardType.Download, 2) { ViewTypesToSkip = new List<Type> { typeof(WizardRegister), typeof(WizardServer), typeof(WizardSharePoint),
                    typeof(WizardFolders), typeof(WizardDefaultConfig), typeof(WizardFinereader), typeof(WizardFileAssociation), typeof(WizardSecurity) } },
            };
            foreach (var option in options)
                option.PropertyChanged += OptionChanged;

            SetRouteOptionGroup(options.Cast<IRouteOption>().ToList());
            WizardTypes = new RouteOptionGroupViewModel<WizardType>("Setup Type") { RouteOptionViewModels = options.AsReadOnly() };
        }

        public override string DisplayName
        {
            get { return "Setup Type"; }
        }

        public RouteOptionGroupViewModel<WizardType> WizardTypes { get; private set; }

        public override bool IsValid()
        {
            return _OptionSelected;
        }

        private void OptionChanged(object sender, PropertyChangedEventArgs e)
        {
            var option = (RouteOptionViewModel<WizardType>)sender;
            if (option.IsSelected)
            {
                BusinessObject.WizType = option.GetValue();
                _OptionSelected = true;
            }
        }
    }
}

/*
 * View model for the wizard's first step, where the user picks one of three input routes: Scan,
 * Full or Both. Reading WizardTypes lazily calls CreateOptions, which has ConfigureRouting build
 * one option per route and wraps the options in the group the view binds to. Each option declares
 * which step views to skip. Selecting an option runs OptionChanged, which records the route on the
 * shared UserSettings, sets the job's scan input and config type, rebuilds routing and
 * recalculates the wizard's step lists. The step is valid only after a route has been selected.
 */
using Simple.ControlLibrary.Wizard.Models;
using Simple.Settings;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Simple.Settings.Wizard
{
    public class WizardPage1VM : WizardStepViewModelBase<UserSettings>
    {
        // Fields
        private bool _OptionSelected;
        /// <summary>
        /// Built on the first read of WizardTypes or by an explicit CreateOptions call. Its options
        /// collection is a read-only view over the list that options held at that moment.
        /// </summary>
        private RouteOptionGroupViewModel<WizardType> _WizardTypes;
        private List<RouteOptionViewModel<WizardType>> options = new List<RouteOptionViewModel<WizardType>>();

        // Constructor
        public WizardPage1VM(UserSettings u) : base(u) { IsCurrentStep = true; }

        // Properties
        /// <summary>
        /// The display name of this step.
        /// </summary>
        public override String DisplayName { get { return BusinessObject.AppName + " Settings Wizard"; } }

        // OnPropertyChanged event calls
        protected override void OnPropertyChanged(string propertyName) { base.OnPropertyChanged(propertyName); }

        // Validation method
        /// <summary>
        /// Determines whether this step and all its data is valid.
        /// If all steps are valid then the Finish option is presented to the user.
        /// </summary>
        public override bool IsValid() { return _OptionSelected; }

        // WizardTypes
        /// <summary>
        /// Get the input type options
        /// Scanner, Folder, Both
        /// </summary>
        public RouteOptionGroupViewModel<WizardType> WizardTypes { get { if (_WizardTypes == null) { CreateOptions(); } return _WizardTypes; } }

        /// <summary>
        /// Creates fresh Scan, Full and Both options with route indexes 0, 1 and 2, and marks as
        /// selected the one matching BusinessObject.WizType. Scan skips the file input and PDF
        /// import steps, Full skips the scanner step, and Both skips none. The options are hooked
        /// to OptionChanged and passed to SetRouteOptionGroup.
        /// </summary>
        private void ConfigureRouting()
        {
            options = new List<RouteOptionViewModel<WizardType>>();

            // !!! DO NOT CHANGE ROUTING ORDER INDEX.

            #region Scanner
            RouteOptionViewModel<WizardType> groupOption = new RouteOptionViewModel<WizardType>(WizardType.Scan, 0)
            {
                ViewTypesToSkip = new List<Type> { typeof(WizardFileInput), typeof(WizardPdfImport) }
            };
            if (BusinessObject.WizType == WizardType.Scan)
            {
                groupOption.IsSelected = true;
            }
            else
            {
                groupOption.IsSelected = false;
            }
            options.Add(groupOption);
            #endregion

            #region Folder
            groupOption = new RouteOptionViewModel<WizardType>(WizardType.Full, 1)
            {
                ViewTypesToSkip = new List<Type> { typeof(WizardScanner) }
            };

            if (BusinessObject.WizType == WizardType.Full)
            {
                groupOption.IsSelected = true;
            }
            else
            {
                groupOption.IsSelected = false;
            }
            options.Add(groupOption);
            #endregion

            #region Both
            groupOption = new RouteOptionViewModel<WizardType>(WizardType.Both, 2)
            {
                ViewTypesToSkip = new List<Type> { }
            };
            if (BusinessObject.WizType == WizardType.Both)
            {
                groupOption.IsSelected = true;
            }
            else
            {
                groupOption.IsSelected = false;
            }
            options.Add(groupOption);
            #endregion


            // OptionChanged fires on every property change of an option, but it acts only when
            // that option reports IsSelected.
            foreach (RouteOptionViewModel<WizardType> option in options)
            {
                option.PropertyChanged += this.OptionChanged;
            }

            // SetRouteOptionGroup takes IRouteOption items, so the typed options are copied into a
            // list of that interface type.
            List<IRouteOption> routeOptions = new List<IRouteOption>();
            for(int i = 0; i < options.Count; i++)
            {
                routeOptions.Add(options[i]);
            }

            SetRouteOptionGroup(routeOptions);
        }

        /// <summary>
        /// Builds the option group. It is called lazily the first time WizardTypes is read, and
        /// again once a job file is loaded.
        /// </summary>
        public void CreateOptions()
        {
            //Configure routing destinations
            ConfigureRouting();

            string displayName = "Input Type";
            _WizardTypes = new RouteOptionGroupViewModel<WizardType>(displayName)
            {
                // Initialize by creating a read-only copy of the internal collection of options
                RouteOptionViewModels = new ReadOnlyCollection<RouteOptionViewModel<WizardType>>(options)
            };


            // If repopulating wizard with a config file, initialize routing path with config file type
            if (BusinessObject.IsConfigFileLoaded)
            {
                // Options are matched by display name, with the Full route under the name Folder.
                // OptionChanged reassigns the options field, but that does not disturb this loop,
                // because foreach keeps the list it started with.
                foreach (var opt in options)
                {
                    if (opt.DisplayName == "Folder" && BusinessObject.WizType == WizardType.Full)
                    {
                        opt.IsSelected = true;
                        _OptionSelected = true;
                        // Called directly with null arguments, which it never reads. This sets up
                        // scan input, file types and step lists for the loaded route just as if
                        // the user had clicked it.
                        OptionChanged(opt, null);
                        BusinessObject.ConfigFile.Job.ConfigType = 1;
                    }
                    if (opt.DisplayName == "Scanner" && BusinessObject.WizType == WizardType.Scan)
                    {
                        opt.IsSelected = true;
                        _OptionSelected = true;
                        OptionChanged(opt, null);
                        BusinessObject.ConfigFile.Job.ConfigType = 0;
                    }
                    if (opt.DisplayName == "Both" && BusinessObject.WizType == WizardType.Both)
                    {
                        opt.IsSelected = true;
                        _OptionSelected = true;
                        OptionChanged(opt, null);
                        BusinessObject.ConfigFile.Job.ConfigType = 2;
                    }
                }
            }
            else
            {
                // With no job loaded nothing is selected, so the step stays invalid until the user
                // picks a route. The getter returns the group just built rather than rebuilding
                // it.
                _OptionSelected = false;
                WizardTypes.RouteOptionViewModels[0].IsSelected = false;
            }
            OnPropertyChanged("WizardTypes");
        }

        // Option selection changed
        private void OptionChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var option = sender as OptionViewModel<WizardType>;
            // Events from options that are not selected are ignored.
            if (option.IsSelected)
            {
                BusinessObject.WizType = option.GetValue();

                // Routing is rebuilt after WizType is set, so the new options mark the chosen
                // route as selected.
                ConfigureRouting();

                //disable scanner input
                if (BusinessObject.WizType == WizardType.Full)
                {
                    // Only the Full route turns scanner input off. ConfigType equals the route
                    // index: Scan 0, Full 1, Both 2.
                    BusinessObject.ConfigFile.Job.Batch.ScanInput = false;
                    BusinessObject.ConfigFile.Job.ConfigType = 1;
                }
                //enable scanner input
                else if (BusinessObject.WizType == WizardType.Scan)
                {
                    BusinessObject.ConfigFile.Job.Batch.ScanInput = true;
                    BusinessObject.ConfigFile.Job.ConfigType = 0;
                }
                //keep scanner checking
                else
                {
                    BusinessObject.ConfigFile.Job.Batch.ScanInput = true;
                    BusinessObject.ConfigFile.Job.ConfigType = 2;
                }

                _OptionSelected = true;

                // File types are enabled for the Folder route only.
                if (option.GetValue() == WizardType.Full)
                {
                    BusinessObject.IsFileTypesEnabled = true;
                }
                else
                {
                    BusinessObject.IsFileTypesEnabled = false;
                }

                // Recalculates the wizard's step lists through the model stored on UserSettings,
                // after the route has changed.
                BusinessObject.WizModel.RecalculateLists(false);

                // A job that has not yet been saved is written to its current path with true as
                // the second argument, whereas the finish path in the window passes false.
                if (!BusinessObject.IsConfigFileSaved) { BusinessObject.SaveConfigFile(BusinessObject.ConfigFilePath, true); }
            }
        }

    }

}

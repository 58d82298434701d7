/*
 * Window that hosts the job configuration wizard. Each constructor calls InitWizard, which
 * resolves the wizard mode on a new UserSettings object and builds one view model and view type
 * per step in a fixed order. It then hands the steps to a WizardView, publishes the settings
 * through WizardReferences and finally loads any given job file. When the wizard model asks to
 * close, ExitWizard confirms with the user and saves on finish. It also records the saved path in
 * SavedConfigFile, which the caller can read after the window closes.
 */
using Simple.ControlLibrary.Wizard;
using Simple.ControlLibrary.Wizard.Views;
using Simple.ControlLibrary.Wizard.Models;
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using System.Windows;

using Simple.Settings;
using Simple.ImageControls;
using Simple.ControlLibrary;
using System.Windows.Interop;
using System.Media;
using System.IO;
using Microsoft.Win32;
using System.Threading;
using System.Runtime.CompilerServices;
using System.Globalization;
using System.Windows.Media.Imaging;

namespace Simple.Settings.Wizard
{
    /// <summary>
    /// A wizard for configuring JalnoNix configuration files.
    /// </summary>
    public partial class SettingsWizard : Window
    {
        // Fields
        public string SavedConfigFile = string.Empty;

        // Constructor
        public SettingsWizard()
        {
            // Only the parameterless constructor sets the thread culture to en-US; the other
            // constructors keep the current culture.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");

            InitializeComponent();

            try
            {
                // Keeps tooltips open for 360000 ms, which is six minutes. Overriding metadata for
                // the same type a second time throws, so that exception is swallowed when another
                // wizard is created in the same process.
                ToolTipService.ShowDurationProperty.OverrideMetadata(typeof(DependencyObject), new FrameworkPropertyMetadata(360000));
            }
            catch
            {
            }

            // An empty path starts a new job in New mode.
            InitWizard("");
        }

        public SettingsWizard(string ConfigFile)
        {
            InitializeComponent();

            InitWizard(ConfigFile);
        }

        public SettingsWizard(string ConfigFile, WizardMode WizMode, string IntegratedMode)
        {
            InitializeComponent();

            InitWizard(ConfigFile, WizMode, IntegratedMode);
        }

        /// <summary>
        /// The defaults give a new, non-integrated job. An explicit integrated mode always wins.
        /// Otherwise, an integrated mode already present on the new settings switches New to
        /// Integrated, and an existing file passed in New mode switches the mode to Modify.
        /// </summary>
        public void InitWizard(string ConfigFile, WizardMode WizMode = WizardMode.New, string IntegratedMode = "")
        {
            // Initialize wizard view model with a single, default business object
            var model = new WizardViewModel<UserSettings>();
            // The mode passed in is applied first and may be replaced by the checks below.
            model.BusinessObject.WizMode = WizMode;

            if (!string.IsNullOrEmpty(IntegratedMode))
            {
                model.BusinessObject.IntegratedMode = IntegratedMode;
            }
            else
            {
                if (!string.IsNullOrEmpty(model.BusinessObject.IntegratedMode) && WizMode == WizardMode.New)
                {
                    model.BusinessObject.WizMode = WizardMode.Integrated;
                    IntegratedMode = model.BusinessObject.IntegratedMode;
                    model.BusinessObject.IntegratedMode = IntegratedMode;
                }
                else
                {
                    if (!string.IsNullOrEmpty(ConfigFile) && WizMode == WizardMode.New && File.Exists(ConfigFile))
                    {
                        model.BusinessObject.WizMode = WizardMode.Modify;
                    }
                }
            }


            string appName = "JalnoNix";
            // The title falls back to the default name when the settings report no application
            // name.
            if (!String.IsNullOrEmpty(model.BusinessObject.AppName))
            {
                appName = model.BusinessObject.AppName;
            }

            this.Title = appName + " Configuration Wizard";

            if (!string.IsNullOrEmpty(ConfigFile) && WizMode == WizardMode.New)
            {
                WizMode = WizardMode.Modify;
            }

            if (!String.IsNullOrEmpty(IntegratedMode))
            {
                WizMode = WizardMode.Integrated;
            }

            string[] args = Environment.GetCommandLineArgs();


            // Populate view model's steps
            List<CompleteStep<UserSettings>> steps = new List<CompleteStep<UserSettings>>();
            CompleteStep<UserSettings> completeStep;

            //add each control and associated VM to the step list

            //Job Level Settings With Input
            var wiz1 = new WizardPage1VM(model.BusinessObject);
            // Reading WizardTypes builds the input type options now, before the steps are handed
            // to the model.
            var y = wiz1.WizardTypes;
            // Only the first step starts marked as visited.
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz1, ViewType = typeof(WizardPage1), Visited = true };
            steps.Add(completeStep);
            model.BusinessObject.Page1VM = wiz1;

            var wiz2 = new WizardFileInputVM(model.BusinessObject);
            // These ViewType values are the types that page one's routes list in ViewTypesToSkip,
            // for example WizardScanner for the Full route.
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz2, ViewType = typeof(WizardFileInput) };
            steps.Add(completeStep);

            var wiz3 = new WizardScannerVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz3, ViewType = typeof(WizardScanner) };
            steps.Add(completeStep);

            var wiz10 = new WizardImageEnhancementVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz10, ViewType = typeof(WizardImageEnhancement) };
            steps.Add(completeStep);

            var wiz11 = new WizardPdfImportVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz11, ViewType = typeof(WizardPdfImport) };
            steps.Add(completeStep);

            var wiz13 = new WizardFileOutputVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz13, ViewType = typeof(WizardFileOutput) };
            steps.Add(completeStep);

            var wiz17 = new WizardDatabaseVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz17, ViewType = typeof(WizardDatabase) };
            steps.Add(completeStep);

            var wiz14 = new WizardIndexingAndFileNamingVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz14, ViewType = typeof(WizardIndexingFileNaming) };
            steps.Add(completeStep);

            var wiz8 = new WizardZoneOcrVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz8, ViewType = typeof(WizardZoneOcr) };
            steps.Add(completeStep);

            var wiz9 = new WizardBarcodeVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz9, ViewType = typeof(WizardBarcode) };
            steps.Add(completeStep);

            var wiz19 = new WizardExportAndLoggingVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz19, ViewType = typeof(WizardExportAndLogging) };
            steps.Add(completeStep);

            var wiz21 = new WizardImprintingVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz21, ViewType = typeof(WizardImprinting) };
            steps.Add(completeStep);

            #region Verticals
            var wiz24 = new WizardIndexingAndFileNamingVMAdv(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz24, ViewType = typeof(WizardIndexingAndFileNamingAdv) };
            steps.Add(completeStep);
            #endregion

            //End steps
            var wiz7 = new WizardCompleteVM(model.BusinessObject);
            completeStep = new CompleteStep<UserSettings> { ViewModel = wiz7, ViewType = typeof(WizardComplete) };
            steps.Add(completeStep);

            // The steps are given to the model in the order they were added above, ending with the
            // completion step.
            model.ProvideSteps(steps);

            // Both cancel and finish reach ExitWizard through this event.
            model.RequestClose += ExitWizard;


            // Step views such as the indexing and OCR pages read the job through this static
            // reference, so it must point at this wizard's settings before they act on it.
            WizardReferences.UserSettingsRef = model.BusinessObject;

            // Init wizard view
            var view = new WizardView();
            view.DataContext = model;
            view.Width = 700;
            view.Height = 615;
            wizardHost.Children.Add(view);


            // Stored so that page one's OptionChanged can recalculate the step lists through the
            // model.
            model.BusinessObject.WizModel = model;

            // A missing icon is skipped. A config file that fails to open is reported, and the
            // wizard stays on its defaults.
            try
            {
                // The icon is loaded from logo.ico beside the executable, when that file exists.
                if (File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"logo.ico")))
                {
                    Uri iconUri = new Uri(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"logo.ico"));
                    Icon = BitmapFrame.Create(iconUri);
                }

                if (!String.IsNullOrEmpty(ConfigFile))
                {
                    model.BusinessObject.OpenConfigFile(ConfigFile);
                    // The input type options are built again, now from the loaded job.
                    wiz1.CreateOptions();
                }
            }
            catch (Exception ex)
            {
                Dialogs.MsgBox(ex.Message, "Open Job File", true);
            }
        }


        #region Exit Wizard

        /// <summary>
        /// Event handler for when the wizard is closed.
        /// </summary>
        public void ExitWizard(object sender, EventArgs e)
        {
            WizardViewModel<UserSettings> wzrd = (WizardViewModel<UserSettings>)sender;

            if (wzrd == null)
                return;

            // If user canceled, close window
            if (wzrd.Canceled)
            {
                var message = "Cancel wizard and discard changes?";

                // Answering No clears Canceled and returns, leaving the window open. Answering Yes
                // falls through to Close without saving.
                bool discardChanges = Dialogs.MsgBoxYesNo(message, "Cancel Wizard");

                // Process message box results to close application or return
                if (discardChanges == false)
                {
                    wzrd.Canceled = false;
                    return;
                }

            }
            // If user finished, save the job file
            else
            {
                // Answering No returns and leaves the window open. Answering Yes saves to the
                // current job path with false as the second argument, then records that path in
                // SavedConfigFile.
                var yesOrNo = Dialogs.MsgBoxYesNo("Save job file and exit wizard?", "Wizard Complete");
                if (yesOrNo == true)
                {
                        wzrd.BusinessObject.SaveConfigFile(wzrd.BusinessObject.ConfigFilePath, false);
                }
                else
                {
                    return;
                }

                SavedConfigFile = wzrd.BusinessObject.ConfigFilePath;
            }

            // Reached only after a confirmed cancel or a confirmed save; SavedConfigFile is not
            // updated on a cancelled close.
            this.Close();
        }
        #endregion


    }
}

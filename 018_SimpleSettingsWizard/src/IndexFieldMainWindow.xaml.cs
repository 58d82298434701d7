/*
 * Hosts the index-field wizard in a window. The constructor wraps the given IndexField and
 * Database in one IndexFieldSettings object, builds five steps whose view models all share it, and
 * hands them to a WizardViewModel shown through a WizardView. In edit mode the starting MatchType
 * comes from the field's UseDictionary and UsePattern flags. The wizard's RequestClose event goes
 * to ExitWizard, which copies the wizard's Canceled flag into IsCanceled and closes the window, so
 * callers read IsCanceled once the window has closed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;

namespace Simple.Settings.Wizard
{
    public partial class IndexFieldMainWindow : Window
    {
        /// <summary>
        /// Set by ExitWizard from the wizard's Canceled flag; read after the window closes to
        /// decide whether to keep the edits. It starts true, so only Finish keeps them (closing
        /// the window with its title-bar X cancels).
        /// </summary>
        public bool IsCanceled { get; private set; } = true;
        /// <summary>
        /// The wizard model whose BusinessObject every step view model shares. WizModel on that
        /// object points back here, so steps such as IndexFieldPage2VM can add and remove steps.
        /// </summary>
        public Simple.ControlLibrary.Wizard.Models.WizardViewModel<IndexFieldSettings> wizModel;

        public IndexFieldMainWindow(IndexField indexField, Database databaseField)
        {
            InitializeComponent();

            wizModel = new Simple.ControlLibrary.Wizard.Models.WizardViewModel<IndexFieldSettings>();
            wizModel.BusinessObject.IndexField = indexField;
            wizModel.BusinessObject.DatabaseField = databaseField;
            wizModel.BusinessObject.WizModel = this.wizModel;
            // A non-empty name marks an existing field, so the wizard opens in edit mode. A null
            // or empty name means a new field.
            if (!string.IsNullOrEmpty(wizModel.BusinessObject.IndexField.Name))
                wizModel.BusinessObject.IsEditMode = true;

            var completeSteps = new List<Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>>();

            var vm1 = new IndexFieldPage1VM(this.wizModel.BusinessObject);
            var wizInit = vm1.WizardTypes;
            // Only this first step starts as visited; the other four start unvisited.
            var step1 = new Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>
            {
                ViewModel = vm1,
                ViewType = typeof(IndexFieldPage1),
                Visited = true
            };
            completeSteps.Add(step1);


            var vm2 = new IndexFieldPage2VM(this.wizModel.BusinessObject);
            var step2 = new Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>
            {
                ViewModel = vm2,
                ViewType = typeof(IndexFieldPage2),
                Visited = false
            };
            completeSteps.Add(step2);

            var vm3 = new IndexFieldZonesVM(this.wizModel.BusinessObject);
            var step3 = new Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>
            {
                ViewModel = vm3,
                ViewType = typeof(IndexFieldZones),
                Visited = false
            };
            completeSteps.Add(step3);

            var vm4 = new IndexFieldTemplateVM(this.wizModel.BusinessObject);
            var step4 = new Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>
            {
                ViewModel = vm4,
                ViewType = typeof(IndexFieldTemplate),
                Visited = false
            };
            completeSteps.Add(step4);

            var vm5 = new IndexFieldDictVM(this.wizModel.BusinessObject);
            var step5 = new Simple.ControlLibrary.Wizard.CompleteStep<IndexFieldSettings>
            {
                ViewModel = vm5,
                ViewType = typeof(IndexFieldDict),
                Visited = false
            };
            completeSteps.Add(step5);

            // The step list is complete here. Later changes go through AddStep and RemoveStep,
            // called from IndexFieldPage2VM's option handler.
            wizModel.ProvideSteps(completeSteps);
            wizModel.RequestClose += new EventHandler(ExitWizard);

            if (this.wizModel.BusinessObject.IsEditMode)
            {
                this.wizModel.RecalculateLists(false);

                // The two stored flags pick one of four match types. For example, UseDictionary
                // true with UsePattern false gives Dictionary, both true gives Both, and both
                // false gives None.
                if (indexField.UseDictionary.Value)
                {
                    if (indexField.UsePattern.Value)
                        wizModel.BusinessObject.MatchType = MatchingType.Both;
                    else
                        wizModel.BusinessObject.MatchType = MatchingType.Dictionary;
                }
                else
                {
                    if (indexField.UsePattern.Value)
                        wizModel.BusinessObject.MatchType = MatchingType.Template;
                    else
                        wizModel.BusinessObject.MatchType = MatchingType.None;
                }
            }
            else
            {
                // A new field starts with no text matching.
                wizModel.BusinessObject.MatchType = MatchingType.None;
            }

            var wv = new Simple.ControlLibrary.Wizard.Views.WizardView();
            wv.DataContext = wizModel;
            // The hosted wizard view gets a fixed size of 640 by 500.
            wv.Width = 640;
            wv.Height = 500;
            wizardHost.Children.Add(wv);

            // Loads logo.ico from the application's base directory when it exists. Any exception
            // while building the icon is swallowed, so the window still opens with its default
            // icon.
            try
            {
                if(File.Exists(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico")))
                {
                    Uri uri = new Uri(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico"));
                    this.Icon = BitmapFrame.Create(uri);
                }
            }
            catch
            {
                 
            }
        }

        public void ExitWizard(object sender, EventArgs e)
         {
             // The sender is expected to be the wizard model raising RequestClose. IsCanceled is
             // false only when that model reports Canceled as false.
             if (((Simple.ControlLibrary.Wizard.Models.WizardViewModel<IndexFieldSettings>)sender).Canceled == false)
                 IsCanceled = false;
             else
                 IsCanceled = true;
             Close();
         }
    }
}

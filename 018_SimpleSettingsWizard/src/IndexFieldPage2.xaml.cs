/*
 * Provides the wizard page where the user names the index field and chooses how its text is
 * matched. The view model lazily builds four route options (None, Template, Dictionary and Both),
 * each listing which later pages it skips. It registers them as the step's route option group and
 * preselects one from the field's stored flags. When an option becomes selected while the template
 * editor is visible, OptionChanged writes the choice back to the IndexField flags and adds or
 * removes the template and dictionary steps on the shared wizard model. IsValid keeps the page
 * from being left until the field has a non-blank name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Simple.Settings.Wizard
{
    public partial class IndexFieldPage2 : UserControl
    {

        public IndexFieldPage2()
        {
            InitializeComponent();
            Instructions.Text = "Enter the field label and general indexing settings. If you are using a database, select the corresponding field.";
        }
    }

    internal class IndexFieldPage2VM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<IndexFieldSettings>
    {

        /// <summary>
        /// Stays null until MatchingTypes is first read, which triggers CreateOptions.
        /// </summary>
        private Simple.ControlLibrary.Wizard.Models.RouteOptionGroupViewModel<MatchingType> _MatchingTypes;

        public IndexFieldPage2VM(IndexFieldSettings i) : base(i)
        {
            this.IsCurrentStep = true;
        }

        public override string DisplayName
        {
            get { return "Index Field"; }
        }

        public override bool IsValid()
        {
            // The name is trimmed first, so a name made only of spaces, such as "   ", counts as
            // empty and keeps the page invalid.
            if (!(this.BusinessObject.IndexField.Name.Trim().Length > 0))
                return false;
            else
                return true;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        public Simple.ControlLibrary.Wizard.Models.RouteOptionGroupViewModel<MatchingType> MatchingTypes
        {
            get
            {
                // Because the options are built on the first read, CreateOptions runs then rather
                // than in the constructor, together with its preselection and step recalculation.
                if (_MatchingTypes == null)
                    this.CreateOptions();
                return _MatchingTypes;
            }
        }

        /// <summary>
        /// Appends every view type skipped by the current route option group to the given list and
        /// returns that same list. With no group set, the list comes back unchanged.
        /// </summary>
        private List<Type> AddExistingTypes(List<Type> ro)
        {
            if (this.RouteOptionGroup != null)
            {
                foreach (Type t in this.RouteOptionGroup.ViewTypesToSkip)
                {
                    ro.Add(t);
                }
            }
            return ro;
        }

        public void CreateOptions()
        {
            var options = new List<Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>>();
            Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType> ro = null;
                    
                // None skips the template page for Filename and FixedText fields, and skips the
                // dictionary page for every field type except LookupField. For example, a
                // LookupField keeps the dictionary page under None.
                ro = new Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>(MatchingType.None, 0);
                ro.ViewTypesToSkip = new List<Type>();
                if (this.BusinessObject.IndexField.Type == FieldType.Filename.ToString() || this.BusinessObject.IndexField.Type == FieldType.FixedText.ToString())
                    ro.ViewTypesToSkip.Add(typeof(IndexFieldTemplate));
                if (this.BusinessObject.IndexField.Type != FieldType.LookupField.ToString())
                    ro.ViewTypesToSkip.Add(typeof(IndexFieldDict));
                options.Add(ro);

                // Template skips the dictionary page, Dictionary skips the template page, and Both
                // skips neither.
                ro = new Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>(MatchingType.Template, 1);
                ro.ViewTypesToSkip = new List<Type>();
                ro.ViewTypesToSkip.Add(typeof(IndexFieldDict));
                options.Add(ro);

                ro = new Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>(MatchingType.Dictionary, 2);
                ro.ViewTypesToSkip = new List<Type>();
                ro.ViewTypesToSkip.Add(typeof(IndexFieldTemplate));
                options.Add(ro);

                ro = new Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>(MatchingType.Both, 3);
                ro.ViewTypesToSkip = new List<Type>();
                options.Add(ro);
                
                // The handlers are attached before any IsSelected is set below, so the
                // preselection itself raises OptionChanged.
                foreach (Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType> o in options)
                {
                    o.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(OptionChanged);
                }

                List<Simple.ControlLibrary.Wizard.Models.IRouteOption> newOptions = new List<Simple.ControlLibrary.Wizard.Models.IRouteOption>();
                for (int i = 0; i < options.Count; i++)
                {
                    newOptions.Add(options[i]);
                }
                // The same options are registered as the step's route group and wrapped read-only
                // for the MatchingTypes property.
                this.SetRouteOptionGroup(newOptions);
                const string Label = "Text Matching Type";
                _MatchingTypes = new Simple.ControlLibrary.Wizard.Models.RouteOptionGroupViewModel<MatchingType>(Label) { RouteOptionViewModels = new ReadOnlyCollection<Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType>>(options) };
                // Preselection matches options by their DisplayName text. With the template editor
                // hidden, None is selected and OptionChanged ignores it, but the flag checks still
                // run for the other options. With the editor visible, the flags select Template
                // (pattern only), Dictionary (dictionary only) or Both, and no option is selected
                // when both flags are false.
                foreach (Simple.ControlLibrary.Wizard.Models.RouteOptionViewModel<MatchingType> o in options)
                {
                    if(o.DisplayName == "None" && this.BusinessObject.IsTemplateEditor == Visibility.Hidden)
                    {
                        o.IsSelected = true;
                        continue;
                    }

                    if (o.DisplayName == "Template")
                    {    
                        if(this.BusinessObject.IndexField.UsePattern.Value == true)
                        {                       
                            if (this.BusinessObject.IndexField.UseDictionary.Value == false)
                            {
                               o.IsSelected = true; 
                               continue;       
                            }
                        }    
                    }

                    if (o.DisplayName == "Dictionary")
                    {    
                        if(this.BusinessObject.IndexField.UseDictionary.Value == true)
                        {                       
                            if (this.BusinessObject.IndexField.UsePattern.Value == false)
                            {
                               o.IsSelected = true; 
                               continue;       
                            }
                        }    
                    }

                    if (o.DisplayName == "Both")
                    {    
                        if (this.BusinessObject.IndexField.UsePattern.Value == true)
                        {
                            if (this.BusinessObject.IndexField.UseDictionary.Value == true)
                            {
                                o.IsSelected = true;
                            }
                        }    
                    }
                }
                // Called after the preselection, so it sees the option chosen above;
                // ShowStepButtons follows it.
                this.BusinessObject.WizModel.RecalculateLists(true);

                this.BusinessObject.WizModel.ShowStepButtons();
        }

        /// <summary>
        /// Raised for any property change on an option. It acts only when that option is selected
        /// and the template editor is visible, so deselecting an option, or any change while the
        /// editor is hidden, does nothing.
        /// </summary>
        private void OptionChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if(this.BusinessObject.IsTemplateEditor == Visibility.Visible)
            {
                Simple.ControlLibrary.Wizard.Models.OptionViewModel<MatchingType> o = sender as Simple.ControlLibrary.Wizard.Models.OptionViewModel<MatchingType>;
                if(o.IsSelected)
                {
                    // Each branch below keeps the IndexField flags and the wizard's steps in line
                    // with the chosen type.
                    this.BusinessObject.MatchType = o.GetValue();
                    if(this.BusinessObject.MatchType == MatchingType.Dictionary)
                    {
                        // Dictionary only: sets the flags, adds the dictionary step, drops the
                        // template step, and clears Template so no pattern text remains.
                        this.BusinessObject.IndexField.UseDictionary = true;
                        this.BusinessObject.IndexField.UsePattern = false;
                        this.BusinessObject.WizModel.AddStep(typeof(IndexFieldDict));
                        this.BusinessObject.WizModel.RemoveStep(typeof(IndexFieldTemplate));
                        this.BusinessObject.IndexField.Template = "";
                    }
                    else if(this.BusinessObject.MatchType == MatchingType.Template)
                    {
                        // Template only is the mirror case, and it clears DictFile instead.
                        this.BusinessObject.IndexField.UsePattern = true;
                        this.BusinessObject.IndexField.UseDictionary = false;
                        this.BusinessObject.WizModel.RemoveStep(typeof(IndexFieldDict));
                        this.BusinessObject.WizModel.AddStep(typeof(IndexFieldTemplate));
                        this.BusinessObject.IndexField.DictFile = "";
                    }
                    else if(this.BusinessObject.MatchType == MatchingType.None)
                    {
                        // None drops both follow-up steps, clears DictFile and both matching
                        // flags, but leaves Template as it was.
                        this.BusinessObject.IndexField.UsePattern = false;
                        this.BusinessObject.IndexField.UseDictionary = false;
                        this.BusinessObject.WizModel.RemoveStep(typeof(IndexFieldTemplate));
                        this.BusinessObject.WizModel.RemoveStep(typeof(IndexFieldDict));
                        this.BusinessObject.IndexField.DictFile = "";
                    }
                    else if(this.BusinessObject.MatchType == MatchingType.Both)
                    {
                        // Both sets both flags and adds both steps, clearing neither Template nor
                        // DictFile.
                        this.BusinessObject.IndexField.UsePattern = true;
                        this.BusinessObject.IndexField.UseDictionary = true;
                        this.BusinessObject.WizModel.AddStep(typeof(IndexFieldDict));
                        this.BusinessObject.WizModel.AddStep(typeof(IndexFieldTemplate));
                    }
                }
            }
        }
    }
}

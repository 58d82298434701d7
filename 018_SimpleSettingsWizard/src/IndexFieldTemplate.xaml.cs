/*
 * Holds the template step: a plain user control and its view model. The view model exposes
 * LastInstance, which is not a separate setting but a "---" marker inside IndexField.Template.
 * When the template starts with a "^^^" prefix, the marker is placed after it.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Simple.Settings.Wizard
{
    public partial class IndexFieldTemplate : UserControl
    {
        public IndexFieldTemplate()
        {
            InitializeComponent();
        }
    }

    internal class IndexFieldTemplateVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<IndexFieldSettings>
    {
        public IndexFieldTemplateVM(IndexFieldSettings i) : base(i)
        {
            this.IsCurrentStep = true;
        }

        public override string DisplayName
        {
            get { return "Template Control"; }
        }

        public override bool IsValid()
        {
            return true;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }

        public bool LastInstance
        {
            get
            {
                // True when the marker leads the template, with or without the prefix; for example
                // "^^^---ABC" gives true and "^^^ABC" gives false.
                if (this.BusinessObject.IndexField.Template.StartsWith("---") || this.BusinessObject.IndexField.Template.StartsWith("^^^---"))
                    return true;
                else
                    return false;
            }
            set
            {
                if (value)
                {
                    // Nothing is added when the marker is already present, so setting true twice
                    // does not double it; "^^^ABC" becomes "^^^---ABC" and "ABC" becomes "---ABC".
                    if (!this.BusinessObject.IndexField.Template.StartsWith("---") && !this.BusinessObject.IndexField.Template.StartsWith("^^^---"))
                        this.BusinessObject.IndexField.Template = this.BusinessObject.IndexField.Template.StartsWith("^^^")
                            ? "^^^---" + this.BusinessObject.IndexField.Template.Substring(3)
                            : "---" + this.BusinessObject.IndexField.Template;
                }
                else
                {
                    // Removal drops the 3 marker characters or, with the prefix, the 6 characters
                    // of "^^^---" before putting "^^^" back; "^^^---ABC" becomes "^^^ABC".
                    if (this.BusinessObject.IndexField.Template.StartsWith("---"))
                        this.BusinessObject.IndexField.Template = this.BusinessObject.IndexField.Template.Substring(3);
                    else if (this.BusinessObject.IndexField.Template.StartsWith("^^^---"))
                        this.BusinessObject.IndexField.Template = "^^^" + this.BusinessObject.IndexField.Template.Substring(6);

                }
                // Raised on every set, even when the template text did not change.
                OnPropertyChanged("LastInstance");
            }
        }
    }

}

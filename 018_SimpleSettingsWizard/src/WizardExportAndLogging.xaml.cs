/*
 * Provides the index and batch log page. Its view model rejects a TransformLog path ending in
 * ".set" and exposes ExportBrush, which is red in that case and a cached gray gradient otherwise,
 * so a view bound to it can flag the bad value.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Simple.ControlLibrary.Wizard;
using Simple.Settings;

namespace Simple.Settings.Wizard
{
    public partial class WizardExportAndLogging : UserControl
    {
        public WizardExportAndLogging()
        {
            InitializeComponent();
            Instructions.Text = "Use the Index log to save index field values to delimited text file that can be imported into 'Excel' as well as many common applications and databases.";
        }
    }

    internal class WizardExportAndLoggingVM : Simple.ControlLibrary.Wizard.Models.WizardStepViewModelBase<UserSettings>
    {
        public WizardExportAndLoggingVM(UserSettings u) : base(u)
        {
            this.IsCurrentStep = true;
        }

        public override string DisplayName
        {
            get { return "Index & Batch Logs"; }
        }

        System.Windows.Media.LinearGradientBrush lgb = null;

        public System.Windows.Media.Brush ExportBrush
        {
            get
            {
                // EndsWith here is case-sensitive, so "job.set" turns red while "job.SET" does
                // not.
                if (this.BusinessObject.ConfigFile.Job.Log.TransformLog.EndsWith(".set"))
                {
                    return Brushes.Red;
                }
                else
                {
                    // The gradient is built once and reused. It uses absolute mapping from the
                    // default start point (0,0) to (0,20). The stops at 0.05 and 0.07 therefore
                    // fall 1 and 1.4 units down, giving a thin dark band at the top before the
                    // lighter fill.
                    if(lgb == null)
                    {
                        lgb = new LinearGradientBrush();
                        lgb.MappingMode = BrushMappingMode.Absolute;
                        lgb.EndPoint = new System.Windows.Point(0, 20);
                        lgb.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#FFABADB3"), 0.05));
                        lgb.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#FFE2E3EA"), 0.07));
                        lgb.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#FFE3E9EF"), 1.0));
                    }
                    return lgb;
                }
            }
        }

        public override bool IsValid()
        {
            // Raising ExportBrush on each validation makes a bound view re-read the brush after
            // TransformLog changes, since nothing else in this class notifies it.
            OnPropertyChanged("ExportBrush");
            if (this.BusinessObject.ConfigFile.Job.Log.TransformLog.EndsWith(".set"))
            {
                return false;
            }
            return true;
        }

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);
        }
    }
}

namespace Simple.ImageControls.Properties {
    
    /// <summary>
    /// The user settings of the image controls (user.config): favourites, view, annotation and
    /// autofill-window values.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get { return defaultInstance; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool UpgradeRequired {
            get { return ((bool)(this["UpgradeRequired"])); }
            set { this["UpgradeRequired"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool MinimizeRibbon {
            get { return ((bool)(this["MinimizeRibbon"])); }
            set { this["MinimizeRibbon"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AutoFixPDF {
            get { return ((bool)(this["AutoFixPDF"])); }
            set { this["AutoFixPDF"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool GetFileIcons {
            get { return ((bool)(this["GetFileIcons"])); }
            set { this["GetFileIcons"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("96")]
        public int RenderResolution {
            get { return ((int)(this["RenderResolution"])); }
            set { this["RenderResolution"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("24")]
        public int AnnotationFontSize {
            get { return ((int)(this["AnnotationFontSize"])); }
            set { this["AnnotationFontSize"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("200")]
        public int ThumbSizeFolder {
            get { return ((int)(this["ThumbSizeFolder"])); }
            set { this["ThumbSizeFolder"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("200")]
        public int ThumbSizePage {
            get { return ((int)(this["ThumbSizePage"])); }
            set { this["ThumbSizePage"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public int ZoomMode {
            get { return ((int)(this["ZoomMode"])); }
            set { this["ZoomMode"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public float Zoom {
            get { return ((float)(this["Zoom"])); }
            set { this["Zoom"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Yellow")]
        public global::System.Drawing.Color AnnotationFillColor {
            get { return ((global::System.Drawing.Color)(this["AnnotationFillColor"])); }
            set { this["AnnotationFillColor"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Black")]
        public global::System.Drawing.Color AnnotationLineColor {
            get { return ((global::System.Drawing.Color)(this["AnnotationLineColor"])); }
            set { this["AnnotationLineColor"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("100")]
        public double AutofillLeft {
            get { return ((double)(this["AutofillLeft"])); }
            set { this["AutofillLeft"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("100")]
        public double AutofillTop {
            get { return ((double)(this["AutofillTop"])); }
            set { this["AutofillTop"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double AutofillWidth {
            get { return ((double)(this["AutofillWidth"])); }
            set { this["AutofillWidth"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("400")]
        public double AutofillHeight {
            get { return ((double)(this["AutofillHeight"])); }
            set { this["AutofillHeight"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection Favorites {
            get { return ((global::System.Collections.Specialized.StringCollection)(this["Favorites"])); }
            set { this["Favorites"] = value; }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        public global::System.Collections.Specialized.StringCollection Searches {
            get { return ((global::System.Collections.Specialized.StringCollection)(this["Searches"])); }
            set { this["Searches"] = value; }
        }
    }
}

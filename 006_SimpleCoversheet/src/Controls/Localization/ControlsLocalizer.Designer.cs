namespace SimpleCoversheet.Controls.Localization {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ControlsLocalizer {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal ControlsLocalizer() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("SimpleCoversheet.Controls.Localization.ControlsLocalizer", typeof(ControlsLocalizer).Assembly);
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Simple Cover Sheet.
        /// </summary>
        internal static string ApplicationCaption {
            get {
                return ResourceManager.GetString("ApplicationCaption", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Configure data source....
        /// </summary>
        internal static string CBindingSourceDesigner_CBindingSourceDesignerWizard {
            get {
                return ResourceManager.GetString("CBindingSourceDesigner_CBindingSourceDesignerWizard", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Delete data source.
        /// </summary>
        internal static string CBindingSourceDesigner_DeleteBindingSource {
            get {
                return ResourceManager.GetString("CBindingSourceDesigner_DeleteBindingSource", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The conversion between these measure units is not supported..
        /// </summary>
        internal static string CUtils_ConversionNotSupported {
            get {
                return ResourceManager.GetString("CUtils_ConversionNotSupported", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Image.
        /// </summary>
        internal static string Common_Image {
            get {
                return ResourceManager.GetString("Common_Image", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to (none).
        /// </summary>
        internal static string Common_None {
            get {
                return ResourceManager.GetString("Common_None", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Could not get the name of a property to deserialize..
        /// </summary>
        internal static string CouldNotGetPropertyNameToDeserialize {
            get {
                return ResourceManager.GetString("CouldNotGetPropertyNameToDeserialize", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to An error occurred while retrieving data from the connection..
        /// </summary>
        internal static string Error_ErrorWhileRetrievingDataFromConnection {
            get {
                return ResourceManager.GetString("Error_ErrorWhileRetrievingDataFromConnection", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Input parameter '{0}' could not be null..
        /// </summary>
        internal static string Error_InputParameterCouldNotBeNull {
            get {
                return ResourceManager.GetString("Error_InputParameterCouldNotBeNull", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unable to convert the value..
        /// </summary>
        internal static string Error_UnableToCast {
            get {
                return ResourceManager.GetString("Error_UnableToCast", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to An unexpected error occurred..
        /// </summary>
        internal static string Error_UnexpectedErrorOccured {
            get {
                return ResourceManager.GetString("Error_UnexpectedErrorOccured", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The display member is not a column of the data source..
        /// </summary>
        internal static string Error_WrongDisplayMemberSpecified {
            get {
                return ResourceManager.GetString("Error_WrongDisplayMemberSpecified", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to in.
        /// </summary>
        internal static string GraphicsUnitInch {
            get {
                return ResourceManager.GetString("GraphicsUnitInch", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to px.
        /// </summary>
        internal static string GraphicsUnitPixel {
            get {
                return ResourceManager.GetString("GraphicsUnitPixel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to mm.
        /// </summary>
        internal static string GraphicsUnitsMillimeter {
            get {
                return ResourceManager.GetString("GraphicsUnitsMillimeter", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The connection string is not valid..
        /// </summary>
        internal static string InvalidConnectionString {
            get {
                return ResourceManager.GetString("InvalidConnectionString", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to False.
        /// </summary>
        internal static string PG_BooleanFalse {
            get {
                return ResourceManager.GetString("PG_BooleanFalse", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to True.
        /// </summary>
        internal static string PG_BooleanTrue {
            get {
                return ResourceManager.GetString("PG_BooleanTrue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Some coversheet elements are connected to '{0}'.{1}Delete it anyway?.
        /// </summary>
        internal static string SomeCoversheetElementsAreConnectedToThis {
            get {
                return ResourceManager.GetString("SomeCoversheetElementsAreConnectedToThis", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to (Data).
        /// </summary>
        internal static string StringArrayTypeConverter_Data {
            get {
                return ResourceManager.GetString("StringArrayTypeConverter_Data", resourceCulture);
            }
        }
    }
}

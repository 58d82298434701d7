/*
 * Holds contact and branding strings read from a registration key under HKEY_LOCAL_MACHINE, with
 * fallbacks to SharedLocalizer resources. Initialize must run before any property is read, because
 * it is the only code that fills the static fields and the fallback getters call Length on them.
 * After Initialize every field is a string, and it is empty when the key or the value is absent.
 * ApplicationCaption, SupportURL, MailSupport and PhoneSupport treat an empty string as a request
 * for the localized default.
 */
using Microsoft.Win32;
using SimpleCoverSheetShared.Localization;

namespace SimpleCoverSheetShared
{
    public static class COEMLocalizer
    {
        #region Member Variables
        private static string m_sApplicationName;
        private static string m_sSIApplicationName;
        private static string m_sSupportURL;
        private static string m_sMainURL;
        private static string m_sOrderURL;
        private static string m_sUpdateURL;
        private static string m_sMailMain;
        private static string m_sMailSupport;
        private static string m_sPhoneMain;
        private static string m_sPhoneSupport;
        #endregion

        #region Properties
        public static string ApplicationCaption
        {
            get
            {
                if ( m_sApplicationName.Length > 0 )
                    return m_sApplicationName;

                return SharedLocalizer.ApplicationCaption;
            }
        }

        /// <summary>
        /// Returns the raw registry value, so it is empty rather than falling back when unset;
        /// ApplicationCaption gives the value with its fallback.
        /// </summary>
        public static string ApplicationName
        {
            get { return m_sApplicationName; }
        }

        public static string SupportURL
        {
            get
            {
                if ( m_sSupportURL.Length > 0 )
                    return m_sSupportURL;

                return SharedLocalizer.AboutForm_SupportURL;
            }
        }

        public static string MainURL
        {
            get { return m_sMainURL; }
        }

        public static string OrderURL
        {
            get { return m_sOrderURL; }
        }
        
        public static string UpdateURL
        {
            get { return m_sUpdateURL; }
        }

        public static string MailMain
        {
            get { return m_sMailMain; }
        }
        
        public static string MailSupport
        {
            get
            {
                if ( m_sMailSupport.Length > 0 )
                    return m_sMailSupport;

                return SharedLocalizer.AboutForm_SupportEmail;
            }
        }
        
        public static string PhoneMain
        {
            get { return m_sPhoneMain; }
        }
        
        public static string PhoneSupport
        {
            get 
            {
                if ( m_sPhoneSupport.Length > 0 )
                    return m_sPhoneSupport;
                return SharedLocalizer.AboutForm_SupportPhone;
            } 
        }
        #endregion
        #region Methods
        public static void Initialize()
        {
            // OpenSubKey returns null when the key does not exist, which sends every field to the
            // empty-string branch.
            RegistryKey key = Registry.LocalMachine.OpenSubKey( @"Software\JalnoNix\Registration" );
            if ( key == null )
            {
                m_sApplicationName = "";
                m_sSIApplicationName = "";
                m_sSupportURL = "";
                m_sMainURL = "";
                m_sOrderURL = "";
                m_sUpdateURL = "";
                m_sMailMain = "";
                m_sMailSupport = "";
                m_sPhoneMain = "";
                m_sPhoneSupport = "";
            }
            else
            {
                // GetValue returns the supplied empty default for a missing value; the string cast
                // throws InvalidCastException if the value exists with a non-string registry type.
                m_sApplicationName = (string)key.GetValue( "OEMCoverSheetName", "" );
                m_sSIApplicationName = (string)key.GetValue( "OEMIndexName", "" );
                m_sSupportURL = (string)key.GetValue( "OEMURLSupport", "" );
                m_sMainURL = (string)key.GetValue( "OEMURLMain", "" );
                m_sOrderURL = (string)key.GetValue( "OEMURLOrder", "" );
                // This second read lets OEMURLOrderCS override OEMURLOrder: if it exists its value
                // wins, otherwise the value just read is passed as the default and kept. For
                // example, with OEMURLOrder set and OEMURLOrderCS absent, m_sOrderURL keeps the
                // OEMURLOrder value.
                m_sOrderURL = (string)key.GetValue( "OEMURLOrderCS", m_sOrderURL );
                m_sUpdateURL = (string)key.GetValue( "OEMURLUpdate", "" );
                m_sMailMain = (string)key.GetValue( "OEMEMailMain", "" );
                m_sMailSupport = (string)key.GetValue( "OEMEMailSupport", "" );
                m_sPhoneMain = (string)key.GetValue( "OEMPhoneMain", "" );
                m_sPhoneSupport = (string)key.GetValue( "OEMPhoneSupport", "" );
            }
        }
        #endregion
    }
}

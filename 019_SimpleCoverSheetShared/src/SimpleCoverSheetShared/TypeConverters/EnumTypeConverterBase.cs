using System;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using System.Resources;

namespace SimpleCoverSheetShared.TypeConverters
{
    public abstract class EnumTypeConverterBase : EnumConverter
    {
        #region member variables
        private Type m_type;
        private Dictionary<string, string> m_dicKeyValue;
        private Dictionary<string, string> m_dicValueKey;
        private int m_prefixLength;
        #endregion

        #region abstract properties
        protected abstract string Prefix { get; }
        protected abstract ResourceManager ResourceManager { get; }
        #endregion

        #region constructors
        public EnumTypeConverterBase( Type type )
            :base( type )
        {
            m_type = type;
            m_prefixLength = Prefix.Length + m_type.Name.Length;

            CreateDictionaries();
        }
        #endregion
        #region private methods
        /// <summary>
        /// Create two dictionaries, the first one has the enum values translate
        /// into the keys. The second one does the reverse
        /// </summary>
        private void CreateDictionaries()
        {
            // get the fields that represent the enum values.
            System.Reflection.FieldInfo[] fields = m_type.GetFields();
            m_dicKeyValue = new Dictionary<string, string>( fields.Length );
            m_dicValueKey = new Dictionary<string, string>( fields.Length );
            string key;
            string val;
            foreach ( System.Reflection.FieldInfo fi in fields )
            {
                key = GetKeyByEnumValue( fi.Name );
                val = ResourceManager.GetString( key );
                if ( val != null )
                {
                    m_dicKeyValue.Add( key, val );
                    m_dicValueKey.Add( val, key );
                }
            }
        }

        private string GetKeyByEnumValue( string name )
        {
            return this.Prefix + m_type.Name + name;
        }
        private string GetEnumValueByKey( string key )
        {
            return key.Substring( m_prefixLength );
        }
        #endregion
        #region public methods
        #region TypeConverter implementation
        public override bool CanConvertTo( ITypeDescriptorContext context, Type destinationType )
        {
            if ( destinationType == typeof( String ) )
                return true;
            return base.CanConvertTo( context, destinationType );
        }
        public override object ConvertTo( ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType )
        {
            if ( destinationType == typeof( System.String ) && value is Enum )
            {
                //value is the string representation of the value.
                string key = GetKeyByEnumValue( value.ToString() );
                string val;
                if ( !m_dicKeyValue.TryGetValue( key, out val ) )
                    // if we did not find a value for this enum we take the name.
                    val = value.ToString();
                return val;
            }
            return base.ConvertTo( context, culture, value, destinationType );
        }
        
        public override bool CanConvertFrom( ITypeDescriptorContext context, Type sourceType )
        {
	        if ( sourceType == typeof( String ) ) 
		        return true;
	        return base.CanConvertFrom( context, sourceType );
        }
        
        public override object ConvertFrom( ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value )
        {
	        if ( value is string )
            {
                // if we have a localized enum that does not share the same name as the key
                //  then we need to first check if the name is a key
                string val = value.ToString();
                if ( m_dicValueKey.ContainsKey( val ) )
                    // we got a key so convert it to the enum name
                    val = GetEnumValueByKey( m_dicValueKey[ val ] );
                return Enum.Parse( m_type, val );
            }
	        return base.ConvertFrom( context, culture, value );
        }
        #endregion
        #endregion
    }
}

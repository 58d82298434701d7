/*
 * Holds the description of one field (name, type description, length and default value), each kept
 * in a backing field behind a plain getter and setter, with empty strings and a length of 255 as
 * defaults.
 */
using System.ComponentModel;

namespace Simple.Settings.Import
{
    public class DocField 
    {
        private string _FieldName = string.Empty;
        public string FieldName
        {
            get { return _FieldName; }
            set { _FieldName = value; }
        }

        private string _FieldType = string.Empty;
        public string FieldType
        {
            get { return  _FieldType;}
            set { _FieldType = value; }
        }

        private int _FieldLength = 255;
        public int FieldLength
        {
            get { return _FieldLength; }
            set { _FieldLength = value; }
        }

        private string _DefaultValue = string.Empty;
        public string DefaultValue
        {
            get { return _DefaultValue; }
            set { _DefaultValue = value; }
        }

        public DocField()
        { 
        }

        /// <summary>
        /// Only Name is required; new DocField("Id") yields an empty type, length 255 and an empty
        /// default, matching the field initializers.
        /// </summary>
        public DocField(string Name, string TypeDesc = "", int Length = 255, string Default = "")
        {
            this.FieldName = Name;
            this.FieldType = TypeDesc;
            this.FieldLength = Length;
            this.DefaultValue = Default;
        }
    }
}

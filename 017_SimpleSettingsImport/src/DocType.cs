/*
 * Describes one document type by a name together with an optional number or string ID, where each
 * constructor sets the name and at most one of the other two.
 */
namespace Simple.Settings.Import
{
    public class DocType
    {
        private string _TypeName = string.Empty;
        public string TypeName 
        {
            get { return _TypeName; }
            set { _TypeName = value; }
        }

        /// <summary>
        /// Has no initializer, so it reads 0 when the object is built by the parameterless,
        /// name-only or name-and-ID constructor.
        /// </summary>
        private int _TypeNumber;

        public int TypeNumber
        {
            get { return _TypeNumber; }
            set { _TypeNumber = value; }
        }

        private string _TypeID = string.Empty;
        public string TypeID
        {
            get { return _TypeID; }
            set { _TypeID = value; }
        }



        public DocType()
        {
        }

        public DocType(string Name)
        {
            this.TypeName = Name;
        }

        public DocType(string Name, int TypeNum)
        {
            this.TypeName = Name;
            this.TypeNumber = TypeNum;
        }

        public DocType(string Name, string ID)
        {
            this.TypeName =Name;
            this.TypeID = ID;
        }

    }
}

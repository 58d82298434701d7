/*
 * Static helpers write an object of type T to a file or an XML writer and read it back, using
 * XmlSerializer, BinaryFormatter or SoapFormatter. Each format has a save method and a load method
 * that go together: a file written by one formatter is read back by the matching Deserialize call
 * with the same T. The file-path overloads open their own stream and close it in a finally block.
 * The XmlWriter and XmlReader overloads leave the caller's writer or reader open.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using System.Runtime.Serialization.Formatters.Soap;
using System.Runtime.Serialization.Formatters.Binary;

namespace SimpleCoverSheet.Utils
{
    public static class SerializeUtility
    {
        public static void SerializeXML<T>( string sFileName, T obj )
        {
            // Passing false for append truncates any existing file, so each save replaces the
            // whole document.
            TextWriter writer = new StreamWriter( sFileName, false );

            try
            {
                XmlSerializer szer = new XmlSerializer( typeof( T ) );
                szer.Serialize( writer, obj );
            }
            finally
            {
                if ( writer != null )
                    writer.Close();
            }
        }
        /// <summary>
        /// The writer is neither closed nor flushed here; the caller owns it and must finish it
        /// before the output is complete.
        /// </summary>
        public static void SerializeXML<T>( XmlWriter writer, T obj )
        {
            XmlSerializer szer = new XmlSerializer( typeof( T ) );
            szer.Serialize( writer, obj );
        }

        public static T DeserializeXML<T>( string sFileName )
        {
            T retVal = default( T );
            // The file is opened with read access only, so a file without write permission can
            // still be loaded.
            FileStream fs = new FileStream( sFileName, FileMode.Open, FileAccess.Read );

            try
            {
                XmlSerializer szer = new XmlSerializer( typeof( T ) );
                // XmlSerializer throws InvalidOperationException when the XML does not match T;
                // the finally block still closes the file.
                retVal = (T)szer.Deserialize( fs );
            }
            finally
            {
                if ( fs != null )
                    fs.Close();
            }

            return retVal;
        }

        public static T DeserializeXML<T>( XmlReader reader )
        {
            XmlSerializer szer = new XmlSerializer( typeof( T ) );
            return (T)szer.Deserialize( reader );
        }

        public static void SerializeBinary<T>( string sFileName, T obj )
        {
            // FileMode.Create overwrites an existing file. BinaryFormatter needs the type of obj,
            // and every type it references, to be marked serializable.
            FileStream fs = new FileStream( sFileName, FileMode.Create );

            try
            {
                IFormatter formatter = new BinaryFormatter();
                formatter.Serialize( fs, obj );
            }
            finally
            {
                if ( fs != null )
                    fs.Close();
            }
        }

        public static T DeserializeBinary<T>( string sFileName )
        {
            T retVal;

            FileStream fs = new FileStream( sFileName, FileMode.Open );

            try
            {
                IFormatter formatter = new BinaryFormatter();
                // The cast throws InvalidCastException if the stored object is not a T.
                retVal = (T)formatter.Deserialize( fs );
            }
            finally
            {
                if ( fs != null )
                    fs.Close();
            }

            return retVal;
        }

        public static void SerializeSOAP<T>( string sFileName, T obj )
        {
            FileStream fs = new FileStream( sFileName, FileMode.Create );

            try
            {
                IFormatter formatter = new SoapFormatter();
                formatter.Serialize( fs, obj );
            }
            finally
            {
                if ( fs != null )
                    fs.Close();
            }
        }

        public static T DeserializeSOAP<T>( string sFileName )
        {
            T retVal;

            FileStream fs = new FileStream( sFileName, FileMode.Open );

            try
            {
                IFormatter formatter = new SoapFormatter();
                retVal = (T)formatter.Deserialize( fs );
            }
            finally
            {
                if ( fs != null )
                    fs.Close();
            }

            return retVal;
        }
    }
}

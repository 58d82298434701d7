/*
 * Serializes each object of a collection to an XML string, using an XmlSerializer built for that
 * object's runtime type, and keeps the strings in a serializable array whose length is the bag's
 * count.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace SimpleCoversheet.Controls
{
    [Serializable()]
    public sealed class CClipboardControlsBag
    {
        public int ControlsInABag
        {
            get
            {
                return m_saControlsSerialized.Length;
            }
        }

        public CClipboardControlsBag(ICollection controls)
        {
            List<string> serializedControls = new List<string>();

            foreach(object obj in controls)
            {
                StringBuilder sb = new StringBuilder(1000);
                StringWriter sw = new StringWriter(sb);
                try
                {
                    XmlSerializer serializer = new XmlSerializer(obj.GetType());

                    serializer.Serialize(sw, obj);
                    serializedControls.Add(sw.GetStringBuilder().ToString());
                }
                finally
                {
                    // Runs even when serialization throws; the exception still leaves the
                    // constructor, so no partly filled bag is returned.
                    sw.Close();
                }
            }

            // An empty collection gives a zero-length array, so the count is 0.
            m_saControlsSerialized = serializedControls.ToArray();
        }

        #region Varaibles

        private string[] m_saControlsSerialized;

        #endregion
    }
}

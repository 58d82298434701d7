/*
 * Supplies the fixed choice lists the wizard pages show, all built from literal strings rather
 * than read from settings or data. Every member builds a new list or dictionary on each call, so a
 * caller can edit what it gets without changing later results. GetIndexTypes reads its names from
 * GetIndexTypesDescriptions, so the two stay in step.
 */
using Simple.Settings;
using System.Collections.Generic;
using System.Linq;

namespace Simple.WizardControls
{
    /// <summary>
    /// The lists the wizard pages offer. Template entries read "pattern (description)"; adding one
    /// to a field keeps the pattern only.
    /// </summary>
    public static class WizardCollections
    {
        public static string GetSampleText()
        {
            // Holds one instance each of a date, an SSN form, a US phone form and a money amount,
            // the kinds the %DATE%, %SSN%, %PHONEUS% and %MONEY% entries of GetBarcode name.
            return "Invoice 10452 dated 03/15/2024 for ACME Corporation, SSN 123-45-6789, phone (555)123-4567, total 1,234.56";
        }

        /// <summary>The field types the field-type page offers, with what each one does.</summary>
        public static Dictionary<string, string> GetIndexTypesDescriptions
        {
            get
            {
                // Keys come from FieldType.ToString(), and the initializer uses Add, so two
                // entries with the same name would throw ArgumentException each time the property
                // is read.
                return new Dictionary<string, string>
                {
                    { FieldType.RICH.ToString(), "Text entered by the user" },
                    { FieldType.RICHFIXED.ToString(), "Text entered by the user, with a default value" },
                    { FieldType.BARCODE.ToString(), "Barcode value read from a zone" },
                    { FieldType.LOOKUP.ToString(), "Value looked up in the database" },
                    { FieldType.OPTICALMARK.ToString(), "Checked or unchecked mark in a zone" },
                    { FieldType.CODELINE.ToString(), "Code line read from the page" },
                    { FieldType.KEYED.ToString(), "Value keyed in, checked against a dictionary" },
                    { FieldType.KEYEDFIXED.ToString(), "Value keyed in, with a template" },
                    { FieldType.REPLICATOR.ToString(), "Value copied from the previous document" },
                    { FieldType.MULTILINE.ToString(), "Several lines of text" },
                    { FieldType.ICR.ToString(), "Handwriting read from a zone" },
                    { FieldType.OCR.ToString(), "Text read from a zone" },
                    { FieldType.SSN.ToString(), "Social security number" }
                };
            }
        }

        public static List<string> GetIndexTypes()
        {
            // Built from the descriptions dictionary, so adding a field type there adds it here
            // too; each call rebuilds both.
            return GetIndexTypesDescriptions.Keys.ToList();
        }

        public static List<string> GetFixed()
        {
            return new List<string> { "%DATE% (today's date)", "%TIME% (the time now)", "%FILENAME% (input file name)", "%PAGECOUNT% (pages in the document)" };
        }

        public static List<string> GetAutoNumber()
        {
            return new List<string> { "1 (1, 2, 3...)", "0001 (0001, 0002...)", "A0001 (A0001, A0002...)" };
        }

        /// <summary>Patterns of the template matching: # digit, A letter, X any character, ? optional.</summary>
        public static List<string> GetBarcode()
        {
            return new List<string>
            {
                "# (a digit)", "A (a letter)", "X (any character)", "? (an optional character)", "| (or)",
                "--- (search from the end)", "^^^ (regular expression)", "%DATE% (date in words or digits)",
                "%DATE4% (date, 4-digit year)", "%DATE2% (date, 2-digit year)", "%SSN% (social security number)",
                "%PHONEUS% (US phone number)", "%MONEY% (amount)", "%USZIP% (state and ZIP code)"
            };
        }

        public static List<string> GetDate()
        {
            // Each format is followed by one sample date written in that format; MMddyy is the
            // only one without separators.
            return new List<string> { "MM/dd/yyyy (12/31/2024)", "dd/MM/yyyy (31/12/2024)", "yyyy-MM-dd (2024-12-31)", "MMddyy (123124)" };
        }

        public static List<string> GetList()
        {
            // Returns an empty list rather than null, so callers can enumerate or add to it
            // directly.
            return new List<string>();
        }

        public static List<string> GetNumbers()
        {
            return new List<string> { "0 (zero)" };
        }

        public static List<string> GetOmr()
        {
            return new List<string> { "100 (black pixels)", "500 (black pixels)", "1000 (black pixels)" };
        }

        public static List<string> GetUnused()
        {
            // Also empty rather than null, like GetList.
            return new List<string>();
        }

        public static List<string> GetOcrPagesToProcess()
        {
            // Plain labels with no parenthesised description, unlike the template lists above.
            return new List<string> { "All Pages", "First Page", "Last Page", "First and Last Page" };
        }

        public static List<string> GetCaseFixing()
        {
            // Each label is written in the case it names, such as "lower case" in lower case.
            return new List<string> { "None", "UPPER CASE", "lower case", "Title Case" };
        }
    }
}

/*
 * Backs the wizard page that edits one index field: WPF binds to its properties, which wrap an
 * IndexField and a Database and read shared lists and job settings through
 * WizardReferences.UserSettingsRef and WizardCollections. The visibility flags, enable flags and
 * template list are recomputed on every read from IndexField.Type and DatabaseField.DatabaseMode,
 * so both objects must be assigned before the view reads them. Commands test the current template
 * or dictionary against SampleText and publish the outcome through MatchResult, append a picked
 * template, edit OCR replace pairs, and open the zone and dictionary pickers. Edits made inside
 * IndexField are announced by raising PropertyChanged for IndexField itself, so bindings re-read
 * its members. A separate converter turns folder keywords into tooltip text.
 */
using Simple.ControlLibrary;
using Simple.ControlLibrary.DatabaseControl;
using Simple.ControlLibrary.Wizard.Models;
using Simple.FileFunctions;
using Simple.Settings.Import;
using Simple.WizardControls;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;

namespace Simple.Settings.Wizard
{
    public class IndexFieldSettings : System.ComponentModel.INotifyPropertyChanged
    {
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        #region Models

        private WizardViewModel<IndexFieldSettings> _WizModel;
        public WizardViewModel<IndexFieldSettings> WizModel
        {
            get { return _WizModel; }
            set
            {
                // Like most setters here, this raises PropertyChanged only when a different value
                // arrives, so assigning the same object again does not refresh bindings.
                if (value != _WizModel)
                {
                    _WizModel = value;
                    PropertyChanged.Notify(() => WizModel);
                }
            }
        }

        private IndexField _IndexField = null;
        public IndexField IndexField
        {
            get { return _IndexField; }
            set
            {
                // Because changing members of the same IndexField never passes this check, the
                // methods below call Notify for IndexField themselves after editing it.
                if (value != _IndexField)
                {
                    _IndexField = value;
                    PropertyChanged.Notify(() => IndexField);
                }
            }
        }
        
        private Database _DatabaseField = null;
        public Database DatabaseField
        {
            get { return _DatabaseField; }
            set
            {
                if (value != _DatabaseField)
                {
                    _DatabaseField = value;
                    PropertyChanged.Notify(() => DatabaseField);
                }
            }
        }

        /// <summary>
        /// Compares the given text, lower-cased and trimmed, with every FieldType name lower-cased,
        /// so " ocr " matches FieldType.OCR while "OCR1" matches nothing; callers use it to guard
        /// Enum.Parse against text that names no member.
        /// </summary>
        private static bool IsFieldType(string fieldType)
        {
            return Enum.GetNames(typeof(FieldType)).Any(x => x.ToLower() == fieldType.ToLower().Trim());
        }
        #endregion

        private bool _IsEditMode = false;
        public bool IsEditMode
        {
            get { return _IsEditMode; }
            set
            {
                _IsEditMode = value;
            }
        }

        /// <summary>
        /// Shows the template editor only for OCR and RESERVED fields; any other type, or a type
        /// string that is not a FieldType name, leaves it Hidden.
        /// </summary>
        public Visibility IsTemplateEditor
        {
            get
            {
                Visibility visibility = Visibility.Hidden;
                if (!IsFieldType(IndexField.Type))
                    return Visibility.Hidden;

                switch ((FieldType)Enum.Parse(typeof(FieldType), IndexField.Type, true))
                {
                    case FieldType.OCR:
                    case FieldType.RESERVED:
                        visibility = Visibility.Visible;
                        break;
                }
                return visibility;
            }
        }

        /// <summary>
        /// Any positive DatabaseMode shows the database controls; zero or a negative mode hides
        /// them.
        /// </summary>
        public Visibility IsDatabaseEnabled
        {
            get
            {
                Visibility visibility = Visibility.Hidden;
                if (DatabaseField.DatabaseMode > 0)
                    visibility = Visibility.Visible;
                else
                    visibility = Visibility.Hidden;

                return visibility;
            }
        }

        /// <summary>
        /// Compares the type string with "OCR" case-sensitively, so a type stored as "ocr" stays
        /// Hidden here even though IsTemplateEditor would show its editor.
        /// </summary>
        public Visibility IsOCRField
        {
            get
            {
                Visibility visibility = Visibility.Hidden;
                if (IndexField.Type == FieldType.OCR.ToString())
                    visibility = Visibility.Visible;

                return visibility;
            }
        }

        /// <summary>
        /// Editing is enabled for DatabaseMode 2 only.
        /// </summary>
        public bool IsEditEnabled
        {
            get
            {
                bool value = false;
                if (DatabaseField.DatabaseMode == 2)
                    value = true;
                return value;
            }
        }
        /// <summary>
        /// Filtering is enabled for DatabaseMode 2 or 3; every other mode returns false.
        /// </summary>
        public bool IsFilterEnabled
        {
            get
            {
                bool value = false;
                switch (DatabaseField.DatabaseMode)
                {
                    case 2:
                    case 3:
                        value = true;
                        break;
                    default:
                        break;
                }
                return value;
            }
        }

        /// <summary>
        /// Passed as the last argument of SearchTemplate when a template is tested.
        /// </summary>
        private bool _RegexTemplates = false;
        public bool RegexTemplates
        {
            get { return _RegexTemplates; }
            set { _RegexTemplates = value; }
        }

        private string _MatchResult = "";
        public string MatchResult
        {
            get { return _MatchResult; }
            set
            {
                // An empty result is replaced by a fixed message, so the test output box always
                // shows text after a test.
                if (value.Length == 0)
                    _MatchResult = "No matches found!";
                else
                    _MatchResult = value;

                PropertyChanged.Notify(() => MatchResult);
                // Asks WPF to re-run CanExecute on all commands, so buttons such as the
                // remove-replacement one re-evaluate after a test finishes.
                CommandManager.InvalidateRequerySuggested();
            }
        }

        /// <summary>
        /// Starts with the sample text from WizardCollections; the user can overwrite it to try
        /// templates and dictionaries against other input.
        /// </summary>
        private string _SampleText = WizardCollections.GetSampleText();
        public string SampleText
        {
            get { return _SampleText; }
            set
            {
                if (value != _SampleText)
                {
                    _SampleText = value;
                    PropertyChanged.Notify(() => SampleText);
                }
            }
        }

        /// <summary>
        /// Built once on first read and then reused, so items added by the view persist for the
        /// life of this object.
        /// </summary>
        private ObservableCollection<string> _StripCharsList = null;
        public ObservableCollection<string> StripCharsList
        {
            get
            {
                if (_StripCharsList == null)
                {
                    _StripCharsList = new ObservableCollection<string>();
                    _StripCharsList.Add("%LF%");
                    _StripCharsList.Add("%TAB%");
                    _StripCharsList.Add("abcdefghijklmnopqrstuvwxyz");
                    _StripCharsList.Add("ABCDEFGHIJKLMNOPQRSTUVWXYZ");
                    _StripCharsList.Add("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ");
                    _StripCharsList.Add("0123456789");
                    // The punctuation set also carries the %LF% and %TAB% tokens, which are also
                    // offered as the first two entries.
                    _StripCharsList.Add("!\"#$%&'()*+,-./:;|<=>?@[\\]^_`{}~\u00A0¡¢£¤¥¦§¨©ª«¬\u00AD®¯°±²³´µ¶·¸¹º»¼½¾¿" + "%LF%%TAB%");
                    _StripCharsList.Add("ÀÁÂÃÄÅÆÇÈÉÊËÌÍÎÏÐÑÒÓÔÕÖ×ØÙÚÛÜÝÞßàáâãäåæçèéêëìíîïðñòóôõö÷øùúûüýþÿ");
                }
                return _StripCharsList;
            }
        }

        /// <summary>
        /// Read from WizardCollections on every access; nothing is cached here.
        /// </summary>
        public Dictionary<string, string> IndexTypesDesc
        {
            get { return WizardCollections.GetIndexTypesDescriptions; }
        }

        public List<string> IndexTypes
        {
            get { return WizardCollections.GetIndexTypes(); }
        }
        
        /// <summary>
        /// Returns the shared collection itself, so changes made through it are seen by every page
        /// that reads UserSettingsRef.FieldMapping.
        /// </summary>
        public ObservableCollection<string> FieldMapping
        {
            get { return WizardReferences.UserSettingsRef.FieldMapping; }
        }
        
        /// <summary>
        /// Chooses the preset templates for the current field type: for example, a DATE field gets
        /// WizardCollections.GetDate(), and BARCODE, OCR and RESERVED share the barcode list. An
        /// unknown type string returns an empty list.
        /// </summary>
        public List<string> TemplateList
        {
            get
            {
                List<string> list = new List<string>();
                
                if (!IsFieldType(IndexField.Type))
                    return list;

                switch ((FieldType)Enum.Parse(typeof(FieldType), IndexField.Type, true))
                {
                    case FieldType.FIXED:
                    case FieldType.CALCULATED:
                        list = WizardCollections.GetFixed();
                        break;
                    case FieldType.DATABASE:
                        // The database mappings are copied into a fresh list, so the caller cannot
                        // alter the shared FieldMapping collection through it.
                        foreach (string item in WizardReferences.UserSettingsRef.FieldMapping)
                        {
                            list.Add(item);
                        }
                        break;
                    case FieldType.AUTONUMBER:
                        list = WizardCollections.GetAutoNumber();
                        break;
                    case FieldType.BARCODE:
                    case FieldType.OCR:
                    case FieldType.RESERVED:
                        list = WizardCollections.GetBarcode();
                        break;
                    case FieldType.DATE:
                        list = WizardCollections.GetDate();
                        break;
                    case FieldType.LIST:
                        list = WizardCollections.GetList();
                        break;
                    case FieldType.NUMBERS:
                        list = WizardCollections.GetNumbers();
                        break;
                    case FieldType.OMR:
                        list = WizardCollections.GetOmr();
                        break;
                    case FieldType.UNUSED:
                        list = WizardCollections.GetUnused();
                        break;
                    default:
                        break;
                }
                return list;
            }
        }

        /// <summary>
        /// Holds the entry picked from TemplateList; AddTemplate reads it.
        /// </summary>
        private string _SelectedTemplate = string.Empty;
        public string SelectedTemplate
        {
            get { return _SelectedTemplate; }
            set
            {
                if (value != _SelectedTemplate)
                {
                    _SelectedTemplate = value;
                    PropertyChanged.Notify(() => SelectedTemplate);
                }
            }
        }

        /// <summary>
        /// Shared list from the user settings, returned without copying.
        /// </summary>
        public List<string> OcrFullTextFieldList
        {
            get { return WizardReferences.UserSettingsRef.OcrFullTextFieldList; }
        }

        public List<string> OcrPagesToProcess
        {
            get { return WizardCollections.GetOcrPagesToProcess(); }
        }

        public List<string> CaseFixing
        {
            get { return WizardCollections.GetCaseFixing(); }
        }

        private MatchingType _MatchType;
        public MatchingType MatchType
        {
            get { return _MatchType; }
            set
            {
                if (value != _MatchType)
                {
                    _MatchType = value;
                    PropertyChanged.Notify(() => MatchType);
                }
            }
        }
        
        /// <summary>
        /// Picks help text for the current field type; an empty or null type gives an empty string.
        /// Enum.Parse is called with ignoreCase true, so "date" selects the DATE text.
        /// </summary>
        public string TemplateDescription
        {
            get
            {
                string text = string.Empty;
                if (!string.IsNullOrEmpty(IndexField.Type))
                {
                    switch ((FieldType)Enum.Parse(typeof(FieldType), IndexField.Type, true))
                    {
                        case FieldType.FIXED:
                            text = "Enter default value for this field. " + "Fixed field constants may also be used.";
                            break;
                        case FieldType.CALCULATED:
                            text = "Enter any text or use preset constants to fill field with calculated values, or a mix of both.";
                            break;
                        case FieldType.DATABASE:
                            text = "Select the database field that will be used to populate this index.";
                            break;
                        case FieldType.AUTONUMBER:
                            text = "Enter the initial seed value for this Autonumber. Value can contain letters but must end in a number.";
                            break;
                        case FieldType.BARCODE:
                            text = "Index field values must match the template pattern.";
                            break;
                        case FieldType.OCR:
                            text = "OCR zone text will be searched for values that match the template pattern. Field will be populated with the first match.";
                            break;
                        case FieldType.RESERVED:
                            text = "Barcode values will be searched for text that matches the template. Barcodes that match the pattern will be accepted.";
                            break;
                        case FieldType.DATE:
                            text = "Enter the default value for this field " + "or a date format pattern to use to standardize entered dates.";
                            break;
                        case FieldType.LIST:
                            text = "List fields don't use templates. You shouldn't be seeing this.";
                            break;
                        case FieldType.NUMBERS:
                            text = "Enter the default numeric value for this field.";
                            break;
                        case FieldType.OMR:
                            text = "Black pixels in OMR zone are counted and if the total is greater than the template value, the field is \"checked\".";
                            break;
                        case FieldType.UNUSED:
                            text = "This field is unused, and so is its template.";
                            break;
                        default:
                            break;
                    }
                }
                return text;
            }
        }

        /// <summary>
        /// Each read builds a new SimpleCommand whose CanExecute is always true; the work is done
        /// by TestTemplate.
        /// </summary>
        public ICommand TestTemplateCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { TestTemplate(); }
                };
            }
        }

        /// <summary>
        /// Searches SampleText with the field's current template; RegexTemplates is passed as the
        /// final flag, and the string returned becomes MatchResult, where empty turns into the
        /// no-match message.
        /// </summary>
        private void TestTemplate()
        {
            Simple.OCREdit.OCRMatch match = new Simple.OCREdit.OCRMatch();
            MatchResult = match.SearchTemplate(SampleText, IndexField.Template, false, false, RegexTemplates);
        }

        public ICommand TestDictionaryCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { TestDictionary(); }
                };
            }
        }

        /// <summary>
        /// Loads the field's dictionary together with the job's database and autofill sources, then
        /// searches SampleText with the job's OCR separator and field length and the field's
        /// DictError setting.
        /// </summary>
        private void TestDictionary()
        {
            try
            {
                Simple.OCREdit.OCRMatch match = new Simple.OCREdit.OCRMatch();
                // ConfigFilePath is passed last, together with the raw DictFile value, which
                // SetOCRDictCommand stores with folder keywords inserted.
                match.LoadDict(
                    IndexField.DictFile,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Database.DataSource,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Autofill.MatchSource,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Database.DataTable,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Autofill.MatchTable,
                    string.Empty,
                    string.Empty,
                    WizardReferences.UserSettingsRef.ConfigFilePath);

                MatchResult = match.SearchDict(
                    SampleText,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Ocr.OcrDictSeparator,
                    IndexField.DictError,
                    WizardReferences.UserSettingsRef.ConfigFile.Job.Ocr.OcrFieldLength,
                    false,
                    false);
            }
            catch (Exception ex)
            {
                // Any load or search exception is shown to the user and MatchResult keeps its
                // previous value.
                MessageBox.Show(ex.Message, "Dictionary Matching Error");
            }
        }

        public ICommand AddTemplateCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x => { AddTemplate(); }
                };
            }
        }

        /// <summary>
        /// Appends the selected preset to the field's template. If the entry contains "(", the text
        /// is cut one character before the first "(" and trimmed: "\d{4} (four digits)" has "(" at
        /// index 6, Substring(0, 5) gives "\d{4}". Blank or null selections do nothing.
        /// </summary>
        private void AddTemplate()
        {
            if (SelectedTemplate == null || SelectedTemplate.Trim().Length == 0)
                return;

            string existing = IndexField.Template;
            string appRegEx = string.Empty;
            
            if (SelectedTemplate.Contains('('))
                appRegEx = SelectedTemplate.Substring(0, SelectedTemplate.IndexOf('(') - 1).Trim();
            else
                appRegEx = SelectedTemplate;

            // A non-blank existing template gets the new piece appended directly with no
            // separator, e.g. "AB" plus "\d{4}" gives "AB\d{4}"; a blank one is replaced.
            if(existing.Trim().Length > 0)
                IndexField.Template = string.Format("{0}{1}", existing, appRegEx);
            else
                IndexField.Template = appRegEx;
            
            // Template was changed inside IndexField, so the field is re-announced for bound
            // controls to refresh.
            PropertyChanged.Notify(() => IndexField);
        }

        /// <summary>
        /// Image shown in the zone dialog. While the stored value is empty, each read tries the
        /// job's batch input folder after expanding folder keywords relative to the config file.
        /// </summary>
        private string _SampleImage = string.Empty;
        public string SampleImage
        {
            get
            {
                if (string.IsNullOrEmpty(_SampleImage))
                    if (!string.IsNullOrEmpty(WizardReferences.UserSettingsRef.ConfigFile.Job.Batch.Input))
                    {
                        try
                        {
                            string[] files = System.IO.Directory.GetFiles(Folders.ReplaceDefaultSpecialFolders(WizardReferences.UserSettingsRef.ConfigFile.Job.Batch.Input, WizardReferences.UserSettingsRef.ConfigFilePath));
                            // Uses the first path Directory.GetFiles returns; an empty folder
                            // leaves the input setting itself as the image path.
                            if (files.Count() > 0)
                                _SampleImage = files[0];
                            else
                                _SampleImage = WizardReferences.UserSettingsRef.ConfigFile.Job.Batch.Input;
                        }
                        catch { }
                    }
                return _SampleImage;
            }
            set
            {
                _SampleImage = value;
            }
        }

        /// <summary>
        /// Opens the zone-drawing dialog seeded with the field's current zone and the job's PdfX
        /// setting, then copies the zone, page number and chosen image back.
        /// </summary>
        private void SetZone()
        {
            DrawFieldZone dlg = new DrawFieldZone(IndexField.ZoneX, IndexField.ZoneY, IndexField.ZoneW,
                                                  IndexField.ZoneH, WizardReferences.UserSettingsRef.ConfigFile.Job.Advanced.PdfX);
            // Sized to 75 percent of the primary screen width and 90 percent of its height.
            dlg.Width = SystemParameters.PrimaryScreenWidth * 0.75;
            dlg.Height = SystemParameters.PrimaryScreenHeight * 0.9;
            dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            dlg.ImageFile = SampleImage;
            dlg.ShowDialog();
            // These assignments run once the modal dialog closes; the return value of ShowDialog
            // is not checked.
            IndexField.ZoneX = dlg.ZoneX;
            IndexField.ZoneY = dlg.ZoneY;
            IndexField.ZoneH = dlg.ZoneH;
            IndexField.ZoneW = dlg.ZoneW;
            IndexField.OcrPagenum = dlg.PageNumber;
            // Keeping the dialog's image means the next zone edit opens on the same picture.
            SampleImage = dlg.ImageFile;
            PropertyChanged.Notify(() => IndexField);
        }

        /// <summary>
        /// Index into IndexField.OcrReplaceText; -1 means no row is selected.
        /// </summary>
        private int _SelectedReplacement = -1;
        public int SelectedReplacement
        {
            get { return _SelectedReplacement; }
            set
            {
                _SelectedReplacement = value;
                PropertyChanged.Notify(() => SelectedReplacement);
            }
        }

        /// <summary>
        /// Prompts for find text and then for replacement text, adding a ReplacePair to the field.
        /// </summary>
        public ICommand AddReplaceCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        string findText = Dialogs.GetInputBox("Enter text to find", "");
                        // Empty find text cancels without asking for the replacement; an empty
                        // replacement is accepted.
                        if (findText.Length > 0)
                        {
                            string replaceText = Dialogs.GetInputBox("Enter text to replace with", "");
                            IndexField.OcrReplaceText.Add(new ReplacePair(findText, replaceText));
                        }
                    }
                };
            }
        }

        /// <summary>
        /// Only executable while a row is selected, i.e. SelectedReplacement is 0 or more; removes
        /// the pair at that index.
        /// </summary>
        public ICommand RemoveReplaceCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => SelectedReplacement >= 0,
                    ExecuteDelegate = x =>
                    {
                        IndexField.OcrReplaceText.RemoveAt(SelectedReplacement);
                    }
                };
            }
        }

        public ICommand SetZoneCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        SetZone();
                    }
                };
            }
        }

        /// <summary>
        /// Lets the user pick a text file as the field's OCR dictionary.
        /// </summary>
        public ICommand SetOCRDictCommand
        {
            get
            {
                return new SimpleCommand
                {
                    CanExecuteDelegate = x => true,
                    ExecuteDelegate = x =>
                    {
                        // select a dict file
                        string dictFile = Dialogs.OpenDialog("",
                            "Text Files (*.txt)|*.txt|All Files (*.*)|*.*", "txt");
                        // An empty result from the open dialog leaves the current dictionary
                        // unchanged.
                        if (dictFile.Length > 0)
                        {
                            // The path is stored after InsertKeywordsForDefaultFolders, relative
                            // to the config file location, and the field is re-announced so the
                            // path box refreshes.
                            IndexField.DictFile = Folders.InsertKeywordsForDefaultFolders(dictFile, WizardReferences.UserSettingsRef.ConfigFilePath);
                            PropertyChanged.Notify(() => IndexField);
                        }
                    }
                };
            }
        }
    }

    /// <summary>
    /// Turns a folder keyword such as "%MYDOCUMENTS%" into the keyword followed by a short
    /// description for use as a tooltip.
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    public class InputFolderTooltip : IValueConverter
    {
        /// <summary>
        /// Shared instance for XAML to reference instead of creating a converter per binding.
        /// </summary>
        public static InputFolderTooltip Instance = new InputFolderTooltip();

        public Object Convert(Object value, Type targetType, Object parameter, CultureInfo culture)
        {
            // Null gives false rather than text; any value that is not a string makes the cast
            // below throw.
            if (value == null)
                return false;

            string tooltip = string.Empty;
            switch ((string)value)
            {
                case "%CONFIGFILEFOLDER%":
                    tooltip = "%CONFIGFILEFOLDER%" + " - folder that config file is saved in";
                    break;
                case "%DEFAULTINPUT%":
                    tooltip = "%DEFAULTINPUT%" + " - default Input folder from global settings";
                    break;
                case "%DEFAULTOUTPUT%":
                    tooltip = "%DEFAULTOUTPUT%" + " - default Output folder from global settings";
                    break;
                case "%DEFAULTLOG%":
                    tooltip = "%DEFAULTLOG%" + " - default Log folder from global settings";
                    break;
                case "%DEFAULTBACKUP%":
                    tooltip = "%DEFAULTBACKUP%" + " - default Backup folder from global settings";
                    break;
                case "%DEFAULTTEMP%":
                    tooltip = "%DEFAULTTEMP%" + " - default Processing folder from global settings";
                    break;
                case "%DEFAULTCONFIG%":
                    tooltip = "%DEFAULTCONFIG%" + " - default Configuration folder from global settings";
                    break;
                case "%MYDOCUMENTS%":
                    tooltip = "%MYDOCUMENTS%" + " - current user My Documents folder";
                    break;
                case "%MYPICTURES%":
                    tooltip = "%MYPICTURES%" + " - current user My Pictures folder";
                    break;
                case "%MYDESKTOP%":
                    tooltip = "%MYDESKTOP%" + " - current user Desktop folder";
                    break;
                case "%COMMONDOCUMENTS%":
                    tooltip = "%COMMONDOCUMENTS%" + " - All Users Shared Documents folder";
                    break;
                case "%APPDATA%":
                    tooltip = "%APPDATA%" + " - current user Application Data folder";
                    break;
                case "%COMMONAPPDATA%":
                    tooltip = "%COMMONAPPDATA%" + " - All Users Application Data folder";
                    break;
                // Unrecognised keywords fall through and produce an empty tooltip.
                default:
                    break;
            }

            return tooltip;
        }

        /// <summary>
        /// One-way only; any attempt to convert back throws NotSupportedException.
        /// </summary>
        public Object ConvertBack(Object value, Type targetType, Object parameter, CultureInfo culture)
        {
            throw new NotSupportedException("Cannot convert back");
        }
    }
}

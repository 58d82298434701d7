/*
 * Runs OCR on an image file with a Tesseract engine and writes the recognized result as PDF or
 * plain text, then offers two ways to pull values out of recognized text: wildcard or regex
 * templates, and dictionary lookups. OCRImage drives the engine, recording progress and the last
 * failure in public fields. SearchTemplate expands named tokens through ReplaceDefaultTemplates,
 * splits them into alternatives and slides windows over the text, testing each with MatchTemplate,
 * which compares characters through MatchChar. Dictionary lines are loaded into OCRDict by
 * LoadDict, LoadDictFile or LoadDictDB, and SearchDict must run after one of them, passing each
 * candidate through SearchDictEntry and SearchSingleDictEntry. GetTextRegion cuts a rectangle of
 * lines and columns out of recognized text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Simple.FileFunctions;
using Atalasoft.Ocr;
using Atalasoft.Ocr.Tesseract;
using Atalasoft.Imaging;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Text.RegularExpressions;

namespace Simple.OCREdit
{
    public class OCRMatch
    {

        /// <summary>
        /// Reset to 0 at the start of each OCRImage call and then overwritten from the engine's
        /// DocumentProgress event; nothing in this class changes OCRProgressMax from 100.
        /// </summary>
        public int OCRProgress = 0;
        public int OCRProgressMax = 100;

        /// <summary>
        /// Cleared at the start of OCRImage and set to the caught exception before it is rethrown,
        /// so it holds the failure of the most recent call.
        /// </summary>
        public Exception LastException = null;

        /// <summary>
        /// One entry per dictionary line in the "Value|term|term..." form parsed by
        /// SearchDictEntry; it is null until a Load method runs, and SearchDict reads its Length,
        /// so a dictionary must be loaded first.
        /// </summary>
        public string[] OCRDict;

        /// <summary>
        /// The engine and PDF translator live as long as the instance and are reused by every
        /// OCRImage call.
        /// </summary>
        private TesseractEngine _engine = new TesseractEngine();
        private PdfTranslator _pdfTrans = new PdfTranslator();
        /// <summary>
        /// Held as fields rather than locals so the catch block in OCRImage can release whichever
        /// of them was opened.
        /// </summary>
        private FileSystemImageSource iSource;
        private System.IO.FileStream fsOut;

        /// <summary>
        /// Translates InFile to OutFile, choosing PDF or plain-text output from OutFile's
        /// extension; failures are recorded in LastException and rethrown after the engine, source
        /// and stream are released.
        /// </summary>
        public void OCRImage(string InFile, string OutFile)
        {
            try
            {
                LastException = null;
                OCRProgress = 0;
                _engine.DocumentProgress += _engine_DocumentProgress;
                string outputPath = OutFile;

                // Reading and writing the same file at once is avoided by writing to a temporary
                // file with the same extension and moving it over OutFile at the end.
                if (InFile == OutFile)
                    outputPath = Files.TempFileExt(Simple.FileFunctions.FileTypes.GetFileExtension(OutFile));

                // The engine persists across calls, so this count check adds the PDF translator
                // only on the first call; later calls already find two translators.
                if (_engine.Translators.Count == 1)
                    _engine.Translators.Add(_pdfTrans);

                // Every Initialize here is paired with a ShutDown on both the success and the
                // error path.
                _engine.Initialize();

                // Image-on-text output plus the per-image compression choice from SetCompression
                // are set again on every call before translating.
                _pdfTrans.OutputType = PdfTranslatorOutputType.ImageOnText;
                _pdfTrans.CompressionSelector = SetCompression;

                iSource = new FileSystemImageSource(InFile,true);
                fsOut = new System.IO.FileStream(outputPath, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite);

                // Any OutFile extension other than pdf yields plain text, for example "scan.txt"
                // or "scan.tif" both get text/plain.
                if (FileTypes.IsInType(OutFile, new string[] { "pdf" }))
                    _engine.Translate(iSource, "application/pdf", fsOut);
                else
                    _engine.Translate(iSource, "text/plain", fsOut);

                // Stream and source are closed before the delete and move below, because the
                // temporary file is still open through fsOut until then.
                fsOut.Close();
                iSource.Dispose();
                _engine.ShutDown();

                // Only true when the temporary path was used, i.e. InFile equals OutFile.
                if (outputPath != OutFile)
                {
                    System.IO.File.Delete(OutFile);
                    System.IO.File.Move(outputPath, OutFile);
                }
            }
            catch (Exception ex)
            {
                // The exception is stored, the engine shut down and the source and stream released
                // before rethrowing to the caller.
                this.LastException = ex;
                _engine.ShutDown();

                if (iSource != null)
                    iSource.Dispose();

                if (fsOut != null)
                    fsOut.Close();

                throw ex;
            }
        }

        /// <summary>
        /// Copies the engine's document progress into OCRProgress for callers to read.
        /// </summary>
        void _engine_DocumentProgress(object sender, OcrDocumentProgressEventArgs e)
        {
            OCRProgress = e.Progress;
        }

        /// <summary>
        /// Assigned as the PDF translator's CompressionSelector, it picks the image compression
        /// from the pixel format.
        /// </summary>
        private PdfImageCompressionType SetCompression(PixelFormat pixelformat)
        {
            //bitonal images use Ccitt4
            if (pixelformat == PixelFormat.Pixel1bppIndexed)
                return PdfImageCompressionType.Ccitt4;

            //else, Jpeg:  
            return PdfImageCompressionType.Jpeg;
        }

        /// <summary>
        /// Expands named tokens into template text: each %TOKEN% is swapped for a '|'-separated
        /// list of wildcard alternatives, except %DATE%, which becomes a regular expression.
        /// </summary>
        private string ReplaceDefaultTemplates(string sTemplate)
        {
            try
            {
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%DATE4%", "##/##/####|##/#/####|#/##/####|#/#/####|##-##-####|##-#-####|#-##-####|#-#-####|##.##.####|##.#.####|#.##.####|#.#.####");
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%DATE2%", "##/##/##|##/#/##|#/##/##|#/#/##|##-##-##|##-#-##|#-##-##|#-#-##|##.##.##|##.#.##|#.##.##|#.#.##");
                // The %DATE% expansion begins with "^^^", so a template using it is switched to
                // regex mode by MatchTemplate and SearchTemplate.
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%DATE%", "^^^(((J(anuary|uly|une))|February|(M(arch|ay))|(A(pril|ugust))|((Sept|Nov|Dec)ember)|October)|(jan|feb|mar|apr|may|jun|jul|aug|sep|oct|nov|dec))[.,]{0,1}[\\s]{0,1}[0-9]{1,2}[.,]{0,1}[\\s]{0,1}(19|20|)\\d\\d|(0[1-9]|[12][0-9]|3[01]|[1-9])(th|rd|st|nd){0,1}[\\s]{0,1}(day\\s){0,1}(of\\s){0,1}(((J(anuary|uly|une))|February|(M(arch|ay))|(A(pril|ugust))|((Sept|Nov|Dec)ember)|October)|(jan|feb|mar|apr|may|jun|jul|aug|sep|oct|nov|dec))[.,]{0,2}[\\s]{0,1}(19|20|)\\d\\d|(0[1-9]|1[012]|[1-9])[- /.](0[1-9]|[12][0-9]|3[01]|[1-9])[- /.](19|20|)\\d\\d|(0[1-9]|[12][0-9]|3[01]|[1-9])[- /.](0[1-9]|1[012]|[1-9])[- /.](19|20|)\\d\\d|(19|20|)\\d\\d[- /.](0[1-9]|1[012]|[1-9])[- /.](0[1-9]|[12][0-9]|3[01]|[1-9])");
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%SSN%", "###-##-####");
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%PHONEUS%", "###-###-####|(###)###-####|###.###.####|### ### ####|(###) ###-####|### ###-####");
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%MONEY%", "###,###.##|##,###.##|#,###.##|######.##|#####.##|####.##|###.##|##.##|#.##");
                // In the zip alternatives "\A" escapes a literal letter A, since a bare A is the
                // letter wildcard in MatchTemplate.
                sTemplate = Simple.FileFunctions.Strings.Replace(sTemplate, "%USZIP%", "\\AH#####|\\AN#####|\\AS#####|CO#####|D\\A#####|DC#####|DO#####|EE#####|EY#####|HO#####|I\\A#####|II#####|IN#####|IO#####|IS#####|K\\A#####|KY#####|M\\A#####|N\\A#####|ND#####|NE#####|NG#####|NT#####|ON#####|PI#####|RE#####|RI#####|RK#####|T\\A#####|TS#####|UT#####|W\\A#####|\\AL#####|\\AK#####|\\AZ#####|\\AR#####|C\\A#####|CO#####|CT#####|DE#####|FL#####|G\\A#####|HI#####|ID#####|IL#####|KS#####|L\\A#####|ME#####|MD#####|MI#####|MN#####|MS#####|MO#####|MT#####|NE#####|NV#####|NH#####|NJ#####|NM#####|NY#####|NC#####|ND#####|OH#####|OK#####|OR#####|P\\A#####|RI#####|SC#####|SD#####|TN#####|TX#####|VT#####|V\\A#####|WV#####|WI#####|WY#####|DC#####");
            }
            catch { }
            // Any failure during replacement is swallowed and the template is returned as far as
            // it was expanded.
            return sTemplate;
        }

        /// <summary>
        /// Compares two one-character strings ignoring ASCII letter case: equal strings match, and
        /// otherwise a capital (ord 65–90) matches the letter 32 codes higher and a lowercase
        /// letter (97–122) the one 32 lower, so "A" (65) matches "a" (97).
        /// </summary>
        public bool MatchChar(string char1, string char2)
        {
            bool bRet = false;


            if (char1 == char2)
            {
                bRet = true;
            }
            else
            {
                // Placed after the equality test, so two empty strings still match while one empty
                // side fails.
                if ((char1.Length == 0) || (char2.Length == 0))
                    return bRet;
                if (Strings.ord(char1) > 64 && (Strings.ord(char1) < 91))
                {
                    if (Strings.ord(char2) == (Strings.ord(char1) + 32))
                        bRet = true;
                }
                else if (Strings.ord(char1) > 96 && (Strings.ord(char1) < 123))
                {
                    if (Strings.ord(char2) == (Strings.ord(char1) - 32))
                        bRet = true;
                }
            }
            return bRet;
        }

        /// <summary>
        /// Tests whether text fits a single template, either as a regex or character by character
        /// with wildcards; the template is not split on '|', so alternatives must be separated
        /// first, as SearchTemplate does.
        /// </summary>
        private bool MatchTemplate(string text, string template, bool bUseRegex)
        {
            try
            {
                template = ReplaceDefaultTemplates(template);
                bool useRegEx = bUseRegex;
                // A leading "^^^" forces regex mode regardless of bUseRegex and is removed before
                // matching.
                if (template.StartsWith("^^^", StringComparison.Ordinal))
                {
                    useRegEx = true;
                    template = template.Substring(3);
                }
                // In regex mode any non-empty match counts as success.
                if (useRegEx)
                    return Strings.MatchRegEx(template, (text)).Length > 0;
                else
                {
                    bool retVal = true;
                    // Length gate: escaped and '?' characters are discounted from the template
                    // length through Strings.CountChar; shorter text fails without a character
                    // scan.
                    if (text.Length >= template.Length - (Strings.CountChar(template, "?") + Strings.CountChar(template, "\\")))
                    {
                        string strTemplateChar;
                        string strTextChar;
                        int i;
                        int iTemplate;
                        int nOffset;

                        // Indexes are 1-based; nOffset counts the template characters consumed by
                        // "\" escapes, so template position i+nOffset lines up with text position
                        // i. When the text runs past the end of the template, Substring throws and
                        // the catch returns false.
                        iTemplate = 1;
                        nOffset = 0;
                        //Loop through all of the text
                        for (i = 1; i <= text.Length; i++)
                        {
                            //Get the template char
                            strTemplateChar = template.Substring(i + nOffset - 1, 1);
                            //Get the text char
                            strTextChar = text.Substring(i - 1, 1);

                            //Wild cards
                            int ASCIIValue;
                            ASCIIValue = Strings.ord(strTextChar);
                            // A backslash makes the next template character literal, compared
                            // case-insensitively through MatchChar, and shifts all later template
                            // positions by one.
                            if (strTemplateChar == "\\")
                            {
                                nOffset++;
                                strTemplateChar = template.Substring(i + nOffset - 1, 1);
                                if (!MatchChar(strTextChar, strTemplateChar))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            else if (strTemplateChar == " ")
                            {
                                // A space in the template accepts space, line feed, carriage
                                // return or tab.
                                if ((ASCIIValue != 32) && (ASCIIValue != 10) && (ASCIIValue != 13) && (ASCIIValue != 9))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            else if (strTemplateChar == "#")
                            {
                                // "#" accepts only codes 48–57, the digits 0–9.
                                if ((ASCIIValue < 48) || (ASCIIValue > 57))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            else if ((strTemplateChar == "*") || (strTemplateChar == "?"))
                            {
                            }
                            else if (strTemplateChar == "A")
                            {
                                // "A" accepts codes 65–90 or 97–122; "*" and "?" above accept any
                                // single character, so "*" never spans more than one.
                                if ((ASCIIValue < 65) || (ASCIIValue > 122) || ((ASCIIValue > 90) && (ASCIIValue < 97)))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            //Letter or digit
                            else if (strTemplateChar == "X")
                            {
                                //If neither a letter nor numeric
                                if (((ASCIIValue < 65) || (ASCIIValue > 122) || ((ASCIIValue > 90) && (ASCIIValue < 97))) && ((ASCIIValue < 48) || (ASCIIValue > 58)))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            else if (strTemplateChar == "/")
                            {
                                // "/" in the template accepts either slash or backslash in the
                                // text.
                                if (!(strTextChar == "/" || strTextChar == "\\"))
                                {
                                    retVal = false;
                                    break; 
                                }
                            }
                            //Exact match plain text required
                            else
                            {
                                // Any other template character must match literally, ignoring
                                // case; e.g. template "##-##" accepts "12-34" but fails "12/34" at
                                // the third character.
                                if (!MatchChar(strTextChar, strTemplateChar))
                                {
                                    retVal = false;
                                    break; 
                                }

                            }
                        }
                    }
                    else
                        retVal = false;
                    return retVal;
                }
            }
            catch
            {
                // Out-of-range Substring calls and other errors all count as no match.
                return false;
            }
        }
    
        /// <summary>
        /// Finds the first part of text that fits template and returns it, or "" when nothing fits;
        /// the optional flags trim literal characters around the wildcard part, and errors return
        /// whatever ret held at that moment.
        /// </summary>
        public string SearchTemplate(string text, string template, bool bStripCharsBeforeVars = false, bool bStripCharsAfterVars = false, bool bUseRegex = false)
        {
            int ASCIIValue;
            string[] strArrTemplate;
            bool useRegEx;
            bool searchFromEnd = false;
            string currentTemplate = template;
            int nOffset;
            string ret = string.Empty;

            try
            {
                ret = "";
                template = ReplaceDefaultTemplates(template);
                useRegEx = bUseRegex;
                // "^^^" is checked first and then "---", so a template combining both must be
                // written "^^^---...".
                if (template.StartsWith("^^^"))
                {
                    useRegEx = true;
                    template = template.Substring(3);
                }

                searchFromEnd = false;
                // "---" makes the window search run from the end of the text, returning the last
                // fitting window instead of the first.
                if (template.StartsWith("---"))
                {
                    searchFromEnd = true;
                    template = template.Substring(3);
                }

                if (useRegEx)
                    ret = Strings.MatchRegEx(template, text);
                else
                {
                    // Each '|' alternative is tried in order; the first one that produces a match
                    // ends the search.
                    strArrTemplate = template.Split('|');
                    for (int alternativeIndex = 0; alternativeIndex <= strArrTemplate.GetUpperBound(0); alternativeIndex++)
                    {
                        currentTemplate = strArrTemplate[alternativeIndex];
                        nOffset = Strings.CountChar("\\", currentTemplate);
                        //Exact Match
                        if ((text == currentTemplate))
                        {
                            ret = text;
                            break;
                        }
                        else if (text.Length <= currentTemplate.Length)
                        {
                            // When the text is no longer than the alternative, the whole text is
                            // tested as it stands.
                            if (MatchTemplate(text, currentTemplate, bUseRegex))
                            {
                                ret = text;
                                break;
                            }
                            else
                                ret = "";
                        }
                        else
                        {
                            // Windows are the alternative's length minus its escapes, because each
                            // "\x" pair matches one text character.
                            if (searchFromEnd)
                            {
                                for (int i = text.Length - (currentTemplate.Length - nOffset) + 1; i >= 1; i--)
                                {
                                    string strSubStr = text.Substring(i - 1, currentTemplate.Length - nOffset);
                                    if (MatchTemplate(strSubStr, currentTemplate, bUseRegex))
                                    {
                                        ret = strSubStr;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // Example: text "Total 12.50 due" with "%MONEY%" fails every
                                // longer money alternative and then "##.##" matches the
                                // 5-character window starting at position 7, returning "12.50".
                                for (int i = 1; i <= (text.Length - (currentTemplate.Length - Strings.CountChar("\\", currentTemplate))) + 1; i++)
                                {
                                    string strSubStr = text.Substring(i - 1, currentTemplate.Length - Strings.CountChar("\\", currentTemplate));
                                    if (MatchTemplate(strSubStr, currentTemplate, bUseRegex))
                                    {
                                        ret = strSubStr;
                                        break;
                                    }
                                }
                            }
                            // Ends the alternative loop once a window matched; otherwise ret stays
                            // "" and the next alternative is tried.
                            if (ret.Length > 0)
                                break;
                        }
                    }
                }
                // Trimming only runs when the matched alternative has a wildcard past its first
                // character (IndexOf > 0); for "##.##" the first "#" is at 0, so "12.50" is
                // returned untouched.
                if ((ret.Length > 0 && (currentTemplate.IndexOf("#") > 0 || currentTemplate.IndexOf("A") > 0 || currentTemplate.IndexOf("?") > 0 || currentTemplate.IndexOf("X") > 0 || currentTemplate.IndexOf("*") > 0)))
                {
                    string sChar = currentTemplate.Substring(0, 1);
                    // Drops literal leading characters from both ret and the template until the
                    // template starts with a variable; with "No.#####USD" and "No.12345USD" this
                    // leaves "12345USD".
                    if (bStripCharsBeforeVars == true)
                    {
                        sChar = currentTemplate.Substring(0, 1);

                        // This branch follows the bUseRegex argument and stops at the first regex
                        // metacharacter instead of a wildcard.
                        if (bUseRegex)
                        {
                            while ((sChar != "[" && sChar != "^" && sChar != "$" && sChar != "." && sChar != "*" && sChar != "+" && sChar != "(") && ret.Length != 0)
                            {
                                if (sChar == "\\")
                                {
                                    ret = ret.Substring(1);
                                    currentTemplate = currentTemplate.Substring(2);
                                }
                                else
                                {
                                    ret = ret.Substring(1);
                                    currentTemplate = currentTemplate.Substring(1);
                                }

                                sChar = currentTemplate.Substring(0, 1);
                            }
                        }
                        else
                        {
                            // Stops at the first wildcard or when ret is used up.
                            while ((sChar != "#" && sChar != "X" && sChar != "A" && sChar != "?" && sChar != "*") && ret.Length != 0)
                            {
                                // An escaped template pair "\x" stands for one text character, so
                                // two template characters go for one of ret.
                                if (sChar == "\\")
                                {
                                    ret = ret.Substring(1);
                                    currentTemplate = currentTemplate.Substring(2);
                                }
                                else
                                {
                                    ret = ret.Substring(1);
                                    currentTemplate = currentTemplate.Substring(1);
                                }

                                sChar = currentTemplate.Substring(0, 1);
                            }
                        }
                    }
                    // Drops literal trailing characters from the end the same way; continuing the
                    // example, "12345USD" becomes "12345".
                    if (bStripCharsAfterVars == true)
                    {
                        // The last two template characters are read so that an escaped final
                        // character ("\x") is recognised and removed as a pair.
                        sChar = currentTemplate.Substring(currentTemplate.Length - 2);
                        if (sChar.Substring(0, 1) == "\\")
                            sChar = "\\";
                        else
                            sChar = sChar.Substring(sChar.Length - 1);

                        if (bUseRegex)
                        {
                            while ((sChar != "]" && sChar != "^" && sChar != "$" && sChar != "." && sChar != "*" && sChar != "+" && sChar != ")") && ret.Length != 0)
                            {
                                if (sChar == "\\")
                                {
                                    ret = ret.Substring(0, ret.Length - 1);
                                    currentTemplate = currentTemplate.Substring(0, currentTemplate.Length - 2);
                                }
                                else
                                {
                                    ret = ret.Substring(0, ret.Length - 1);
                                    currentTemplate = currentTemplate.Substring(0, currentTemplate.Length - 1);
                                }

                                sChar = currentTemplate.Substring(currentTemplate.Length - 2);
                                if (sChar.Substring(0, 1) == "\\")
                                    sChar = "\\";
                                else
                                    sChar = sChar.Substring(sChar.Length - 1);
                            }
                        }
                        else
                        {
                            while ((sChar != "#" && sChar != "X" && sChar != "A" && sChar != "?" && sChar != "*") && ret.Length != 0)
                            {
                                if (sChar == "\\")
                                {
                                    ret = ret.Substring(0, ret.Length - 1);
                                    currentTemplate = currentTemplate.Substring(0, currentTemplate.Length - 2);
                                }
                                else
                                {
                                    ret = ret.Substring(0, ret.Length - 1);
                                    currentTemplate = currentTemplate.Substring(0, currentTemplate.Length - 1);
                                }

                                sChar = currentTemplate.Substring(currentTemplate.Length - 2);
                                if (sChar.Substring(0, 1) == "\\")
                                    sChar = "\\";
                                else
                                    sChar = sChar.Substring(sChar.Length - 1);
                            }
                        }
                    }
                    // Trailing "?" positions are optional: each one is dropped from ret unless it
                    // holds a digit. Template "A###??" with "B123x." removes "." and then "x",
                    // leaving "B123".
                    while (currentTemplate.Substring(currentTemplate.Length - 1) == "?")
                    {
                        if (ret.Length >= currentTemplate.Length)
                        {
                            string strLastChar = ret.Substring(currentTemplate.Length - 1);
                            ASCIIValue = Strings.ord(strLastChar);
                            if ((ASCIIValue < 48) || (ASCIIValue > 57) || ((ASCIIValue >= 65) && (ASCIIValue <= 90)) || ((ASCIIValue >= 97) && (ASCIIValue <= 122)))
                                ret = ret.Substring(0, currentTemplate.Length - 1);
                        }
                        currentTemplate = currentTemplate.Substring(0, currentTemplate.Length - 1);
                    }
                }
            } catch { }
            // After a swallowed exception the value is returned as it stood, so a partially
            // trimmed match can come back.
            return ret;
        }

        public string GetTextRegion(string text, string strCurrentFile, string strCurTempFolder, string strCurInputFolder, int X, int Y, int w, int h)
        {

            string[] strArrText;


            string strOutput = text;
            try
            {
                text = text = Strings.Replace(strCurrentFile, strCurTempFolder, strCurInputFolder) + System.Environment.NewLine + text;
                if ((X == 0 && Y == 0 && w == 0 && h == 0))
                {
                    strOutput = text;
                }
                else
                {
                    strArrText = text.Split(new string[] { System.Environment.NewLine }, StringSplitOptions.None);
                    strOutput = "";
                    // A height of 0 means every line from Y to the end.
                    if ((h == 0))
                        h = strArrText.GetUpperBound(0) - Y + 1;
                    for (int i = Y; i <= ((Y + h) - 1); i++)
                    {
                        // Heights running past the last line just stop early.
                        if ((i > strArrText.GetUpperBound(0)))
                            break;
                        if ((strOutput.Length > 0))
                            strOutput = strOutput + System.Environment.NewLine;
                        // X and w both 0 take whole lines; lines no longer than X add only the
                        // line separator.
                        if ((X == 0 && w == 0))
                        {
                            strOutput = strOutput + strArrText[i];
                        }
                        else if ((X < strArrText[i].Length))
                        {
                            // With only w set the line is cut from column 0, with only X set from
                            // 0-based index X, and with both set X is taken as 1-based (X-1); a
                            // width reaching past the line end throws and ends the cut.
                            if ((X == 0))
                            { strOutput = strOutput + strArrText[i].Substring(0, w); }
                            else if ((w == 0))
                            { strOutput = strOutput + strArrText[i].Substring(X); }
                            else
                            { strOutput = strOutput + strArrText[i].Substring(X - 1, w); }
                        }
                    }
                }
            }
            catch { }
            // On an exception the lines built so far are returned; if it happens before the cut
            // starts, the original text comes back.
            return strOutput;
        }

        /// <summary>
        /// Returns MatchValue when text matches one dictionary term under the chosen mode,
        /// otherwise "". MaxErrors is a fraction of the term length; with the default 0 only an
        /// exact comparison score passes.
        /// </summary>
        public string SearchSingleDictEntry(string text, string MatchTerm, string FullTerm, string MatchValue, bool Exact, bool Negative, bool FirstEntry, double MaxErrors = 0)
        {
            int i;
            string ret = string.Empty;

            // A literal equality always matches; the trimmed comparison only applies to the
            // entry's last term, flagged by FirstEntry.
            try
            {
                //Exact Match
                if ((text == MatchTerm || ((text == MatchTerm.Trim() && FirstEntry != false))))
                {
                    ret = MatchValue;
                    //Exact Instead
                }
                else if ((Exact == true && Negative == false))
                {
                    // Exact mode compares against the full raw term (including any "&&" parts and
                    // "^" prefix) and is skipped for negative terms.
                    if ((text == FullTerm))
                        ret = MatchValue;
                    else
                        ret = "";
                    //MatchText is Longer
                }
                else if ((text.Length <= MatchTerm.Length))
                {
                    // Pass threshold is MatchTerm.Length × MaxErrors, so a 10-character term with
                    // MaxErrors 0.2 accepts a Strings.MatchString result of up to 2.
                    if ((Strings.MatchString(text, MatchTerm, MaxErrors) <= (MatchTerm.Length * MaxErrors)))
                    {
                        ret = MatchValue;
                    }
                    else
                        ret = "";
                    //Search term is longer
                }
                else
                {
                    // Every window of the term's length is tested and the loop does not stop on a
                    // hit, so any passing window yields MatchValue.
                    for (i = 1; i <= (text.Length - MatchTerm.Length) + 1; i++)
                    {
                        string strSubStr = text.Substring(i - 1, MatchTerm.Length);

                        if ((Strings.MatchString(strSubStr, MatchTerm, MaxErrors) <= (MatchTerm.Length * MaxErrors)))
                        {
                            ret = MatchValue;
                        }
                    }
                }
            }

            catch
            {
                // Any failure means no match.
                ret = "";
            }
            return ret;
        }


        /// <summary>
        /// Evaluates one dictionary line: part 0 is the value returned and the remaining '|' parts
        /// are terms; a line with one part serves as both value and term. A term starting with "^"
        /// is negative, and "&amp;&amp;" joins parts that must all match.
        /// </summary>
        public string SearchDictEntry(string text, string DictEntry, bool Exact = false, double MaxErrors = 0)
        {
            bool blnFound;
            bool Negative;

            string ret = string.Empty;
            string[] DictTerm;
            string[] DictTerms;
            int i;
            int iTerm;
            string searchTerm;
            int j;
            string retVal = "";
            string[] strArrMustHave = new string[] { "&&" };

            try
            {
                searchTerm = DictEntry;
                DictTerm = searchTerm.Split('|');
                //SearchTerm & MatchTerm, MatchValue & "|" & SearchTerm
                if ((DictTerm.Length) > 1)
                {
                    // With more than one part the value itself is not searched as a term.
                    i = 1;
                }
                else
                {
                    i = 0;
                }

                // Terms are checked from last to first, and each full match overwrites retVal, so
                // the lowest-indexed matching term decides the result.
                for (j = DictTerm.GetUpperBound(0); j >= i; j--)
                {
                    searchTerm = DictTerm[j];
                    // An empty term throws here and the whole entry returns "".
                    if ((searchTerm.Substring(0, 1) != "^"))
                    {
                        Negative = false;
                    }
                    else
                    {
                        Negative = true;
                        searchTerm = searchTerm.Substring(1);
                    }
                    // Required parts are tested from last to first and the loop ends on the first
                    // part that fails, leaving ret empty.
                    DictTerms = searchTerm.Split(strArrMustHave, StringSplitOptions.RemoveEmptyEntries);
                    blnFound = true;
                    for (iTerm = DictTerms.GetUpperBound(0); (iTerm >= 0 && blnFound != false); iTerm--)
                    {
                        // FirstEntry is true only for the last term, which therefore also matches
                        // against its trimmed form.
                        ret = SearchSingleDictEntry(text: text, MatchTerm: DictTerms[iTerm], FullTerm: DictTerm[j], MatchValue: DictTerm[0], Negative: Negative, Exact: Exact, FirstEntry: DictTerm.GetUpperBound(0) == j, MaxErrors: MaxErrors);
                        if (ret.Length == 0)
                        {
                            blnFound = false;
                        }
                    }

                    //we get here b/c we had an entry match 
                    if ((ret.Length > 0))
                    {
                        // A matching negative term clears the result, but a lower-indexed positive
                        // term matched later sets it again.
                        if ((Negative))
                        {
                            retVal = "";
                        }
                        else
                        {
                            retVal = ret;
                        }
                    }
                }
            }
            catch { retVal = ""; }
            return retVal;
        }


        /// <summary>
        /// Loads OCRDict from a file when theField (after special-folder expansion) is a full path,
        /// otherwise from a database through Connection1, falling back to Connection2 when nothing
        /// was loaded.
        /// </summary>
        public void LoadDict(string theField = "", string Connection1 = "", string Connection2 = "", string Table1 = "", string Table2 = "", string theUser = "", string thePW = "",string ConfigFile="")
        {
            string theFile = Simple.FileFunctions.Folders.ReplaceDefaultSpecialFolders(theField, ConfigFile);
            OCRDict = new string[0];

            // A full path returns straight after the file load, so no database is tried and a
            // missing file throws.
            if (Files.IsFullPath(theFile)) 
            {
                LoadDictFile(theFile);
                return;
            }

            // Database loads receive the unexpanded theField, which may carry a "Table|Field"
            // pair, and Table1 as the table.
            if (Connection1.Length > 0)
            {
                theFile = Strings.GetConnectionString(Connection1, theUser, thePW,ConfigFile);
                LoadDictDB(theFile, theField, Table1);
            }

            // Also runs when Connection1 was empty, since OCRDict is still empty then.
            if (OCRDict.Length == 0)
            {
                theFile = Strings.GetConnectionString(Connection2, theUser, thePW, ConfigFile);
                LoadDictDB(theFile, theField, Table1);
            }
        }

       //Load Dictionary File
        public void LoadDictFile(string theFile)
        {

            // OCRDict is cleared first, so a missing file leaves it empty before the exception; a
            // relative name is resolved against Folders.App().
            OCRDict = new string[0];
            string sFile, theFilePath;

            if (!Files.IsFullPath(theFile))
                theFilePath = System.IO.Path.Combine(Simple.FileFunctions.Folders.App(), theFile);
            else
                theFilePath = theFile;

            if (System.IO.File.Exists(theFilePath))
            {
                sFile = System.IO.File.OpenText(theFilePath).ReadToEnd();
                // Entries are split on Environment.NewLine with blank lines dropped, so each
                // non-empty line becomes one dictionary entry.
                this.OCRDict = sFile.Split(new string[]{System.Environment.NewLine},StringSplitOptions.RemoveEmptyEntries);
                return; 
            }

            // The exception carries the name as passed in, not the resolved path.
            throw new FileNotFoundException("List file not found.", theFile);
        }

        //Load from a DB Files
        public void LoadDictDB(string theConn, string theField, string theTable = "")
        {
            // Fills OCRDict with one field from every row of a table; any error is swallowed and
            // leaves OCRDict empty, since it is only assigned after all rows are read.
            try
            {
                OCRDict = new string[0];
                int x;
                string field = theField;
                List<string> array = new List<String>();

                // A theField of "Table|Field" overrides theTable; a "|" at index 0 is not treated
                // as a separator.
                x = theField.IndexOf('|');
                if (x > 0)
                {
                    theTable = theField.Substring(0, x);
                    field = theField.Substring(x + 1);
                }
                var connection = new OleDbConnection(theConn);
                
                var dataAdapter = new OleDbDataAdapter();
                OleDbCommand selectCommand = new OleDbCommand("Select " + field + " from " + theTable, connection);
                dataAdapter.SelectCommand = selectCommand;
                DataSet theDS = new DataSet();
                // OleDbDataAdapter.Fill opens the closed connection itself and closes it again
                // when done.
                dataAdapter.Fill(theDS);
                connection.Close();

                DataTable theTable1 = theDS.Tables[0];
                foreach (DataRow thisrow in theTable1.Rows) 
                    array.Add(thisrow[field].ToString());

                // Rows are read by the column name from field, and each value becomes one entry
                // through ToString.
                OCRDict = array.ToArray();
            }
            catch { }
        }

        /// <summary>
        /// Looks the OCR result up in OCRDict and returns the value of the last matching dictionary
        /// line, or "" when none matches or the dictionary is empty.
        /// </summary>
        public string SearchDict(string result, string strOCRDictSep = "|", double sngMaxOCRDictErr = 0, string strOCRFieldLength = "0", bool bExact = false, bool SplitResult = false)
        {
            string lastMatch = "";
            string cur;
            string[] arrResult;
            string[] arrFieldLength;
            string ret;
            int intOCRFieldLength = 0;


            if (OCRDict.Length == 0)
                return "";

            // With SplitResult the result is cut on strOCRDictSep into several candidates, empty
            // pieces dropped; otherwise it is one candidate.
            if (!SplitResult)
                arrResult = new string[] { result };
            else
                arrResult = result.Split(new string[] { strOCRDictSep }, StringSplitOptions.RemoveEmptyEntries);

            // strOCRFieldLength holds '|'-separated prefix lengths; each positive one truncates
            // the candidate, while 0 or non-numbers use it whole. "5|0" on "12345-678" tries
            // "12345" and then "12345-678".
            arrFieldLength = strOCRFieldLength.Split(new char[]{'|'});

            for (int j = 0; j <= arrResult.GetUpperBound(0); j++)
            {
                for (int k = 0; k <= arrFieldLength.GetUpperBound(0); k++)
                {
                    intOCRFieldLength = 0;
                    int.TryParse(arrFieldLength[k], out intOCRFieldLength);
                    if (intOCRFieldLength > 0)
                    {
                        if (intOCRFieldLength <= arrResult[j].Length)
                            cur = arrResult[j].Substring(0, intOCRFieldLength);
                        else
                            cur = arrResult[j];
                    }
                    else
                        cur = arrResult[j];

                    // Every candidate, length and dictionary line is tried and each hit overwrites
                    // lastMatch, so later pieces and later dictionary lines take precedence.
                    for (int i = 0; i <= OCRDict.GetUpperBound(0); i++)
                    {
                        ret = SearchDictEntry(cur, OCRDict[i], bExact, sngMaxOCRDictErr);
                        if (ret.Length > 0)
                            lastMatch = ret;
                    }
                }
            }
            return lastMatch;
        }
    }
}

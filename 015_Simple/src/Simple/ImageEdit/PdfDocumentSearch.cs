namespace Simple.ImageEdit
{
    using System.Text.RegularExpressions;

    using Atalasoft.Imaging;
    using Atalasoft.Pdf;
    using Atalasoft.Pdf.TextExtract;

    using Simple.FileEditor;

    /// <summary>
    /// Simple class to perform a PDFTextDocument search
    /// It searches for the string or regex string
    /// provided passing the string SearchString to the
    /// delegate that is called when a find is found
    /// </summary>
    public class PdfDocumentSearch
    {
        public delegate void FindTextHandler(PdfTextPage pdfPage, int pageNum, int charIndex, int len, AtalaFileStream fileStream);

        public int pageAnnoCount = 0;

        public int totalAnnoCount = 0;

        public int ProcessedFiles = 0;

        public string currentFile
        {
            get
            {
                return this._currentFile;
            }

            set
            {
                this._currentFile = value;
            }
        }

        public int currentFindPage = -1;

        private string _currentFile = string.Empty;

        private int _currentFindPos = 0;
        public int totalFindPages = 0;
        /// <summary>
        /// Initializes a new instance of the PdfDocumentSearch class
        /// </summary>
        /// <param name="startPage"> The start page of the search</param>
        public PdfDocumentSearch(int startPage)
        {
            // Set the initial find page to start
            this.currentFindPage = startPage;
        }

        /// <summary>
        /// This method resets the FindNext method if a new search is desired
        /// </summary>
        /// <param name="startPage"> The start page of the search</param>
        public void ResetSearch(int startPage)
        {
            // Reset the initial search position
            this._currentFindPos = 0;

            // Set the initial find page to start
            this.currentFindPage = startPage;
        }
        public string NextRegexMatch(PdfTextPage cPage, string SearchString, int StartPos = 0)
        {
            string s = string.Empty;
            string s1 = string.Empty;
            s = s1 = cPage.GetText(0, cPage.CharCount).ToString().Substring(StartPos);
            Regex r = new Regex(SearchString);
            return r.Match(s1).ToString();
        }
        /// <summary>
        /// Performs the search and passes each find to the provided onFindText handler
        /// </summary>
        /// <param name="stream"> The PDF document </param>
        /// <param name="findText"> The text or regEx to search for </param>
        /// <param name="matchCase"> Whether or not to match case</param>
        /// <param name="wholeWord"> Whether or not to search for the whole word</param>
        /// <param name="onFindText"> The function that takes the FindTextHandler</param>
        /// <param name="StopOnLastPage"> Whether or not to stop matching searching after the current page has been searched. This is for Find Pages mode</param>
        /// <param name="UseRegEx"> Whether or not to use the Regular expressions </param>
        /// <returns></returns>
        public string FindNext(AtalaFileStream stream, string findText, bool matchCase, bool wholeWord, FindTextHandler onFindText, bool StopOnLastPage = false, bool UseRegEx = false)
        {
            // get this into a local variable to avoid hitting the global property
            // tens of thousands of times
            int thisFindPage = currentFindPage;

            // Boolean to stop finding when no further find occurs
            bool stopFind = false;

            // Boolean to set if any result has been found
            // to trigger the notFound calls
            bool foundSomething = false;

            // Boolean to check if we've already gone through the whole PDF
            bool finishedFileCheck = false;

            // The text to searched for in the PDF
            string findSearchString = findText;

            // Original search string
            string originalFindSearchString = string.Empty;

            // The stream is shared with the handler and with earlier calls, so it is rewound
            // before PdfTextDocument reads it from the start.
            stream.Seek(0, System.IO.SeekOrigin.Begin);

            using (PdfTextDocument doc = new PdfTextDocument(stream))
            {
                // The loop ends on a hit, which sets stopFind, or by break once every page has
                // been searched again back to the starting page. Pages wrap with modulo, so with 5
                // pages, page 4 is followed by page 0.
                while (!stopFind)
                {

                    // Gets the current page from the stream
                    PdfTextPage currentPage = doc.GetPage(thisFindPage);
                        
                    // Only perform the logic if the page has characters
                    if (currentPage.CharCount > 0)
                    {

                        // If we're doing a regular expression match
                        if (UseRegEx)
                        {
                            // In regex mode the matched text becomes the plain search string for
                            // this page. A pattern with no match, or one that only matches an
                            // empty string, gives an empty string and moves the search to the next
                            // page.
                            findSearchString = NextRegexMatch(currentPage, findText, this._currentFindPos);
                        }

                        if (string.IsNullOrEmpty(findSearchString))
                        {
                            // finishedFileCheck means the search has wrapped back to the starting
                            // page. A miss at that point ends the search.
                            if (finishedFileCheck)
                            {
                                break;
                            }
                            else
                            {
                                // The hits counted on the page being left are folded into the
                                // total before the per-page count restarts.
                                totalAnnoCount += pageAnnoCount;
                                pageAnnoCount = 0;
                                thisFindPage++;
                                thisFindPage %= doc.PageCount;
                                _currentFindPos = 0;

                                // Coming back to the page where this call began marks the whole
                                // document as searched. That page is then searched once more from
                                // position 0.
                                if (thisFindPage == currentFindPage)
                                {
                                    finishedFileCheck = true;
                                }
                            }
                        }
                        else
                        {

                            // Search the current page starting at the current position
                            using (PdfSearchResults results = currentPage.Search(this._currentFindPos, findSearchString, matchCase, wholeWord))
                            {

                                // The handler is called for at most one hit per loop pass. Later
                                // hits come from later calls, which start at _currentFindPos.
                                results.FindNext();

                                if (results.HasResults)
                                {
                                    foundSomething = true;
                                    originalFindSearchString = findSearchString;

                                    onFindText.Invoke(currentPage, thisFindPage, results.StartIndex, results.CharCount, stream);

                                    if (StopOnLastPage)
                                    {
                                        // In Find Pages mode, a hit on an earlier page than the
                                        // last find, or at or before the last position on the same
                                        // page, means the search has wrapped. The handler has
                                        // already been called for this hit, and the method returns
                                        // an empty string.
                                        if (((currentFindPage > thisFindPage) || (currentFindPage == thisFindPage && _currentFindPos >= (results.StartIndex + 1))))
                                        {
                                            totalAnnoCount += pageAnnoCount;
                                            stopFind = false;
                                            finishedFileCheck = true;
                                            break;
                                        }
                                    }

                                    // A fresh hit ends this call. The next call resumes from
                                    // currentFindPage and _currentFindPos.
                                    stopFind = true;


                                    // totalFindPages counts pages with at least one hit. The first
                                    // hit on the starting page counts that page once.
                                    if (currentFindPage != thisFindPage)
                                    {
                                        totalFindPages++;
                                        totalAnnoCount += pageAnnoCount;
                                        pageAnnoCount = 1;
                                    }
                                    else
                                    {
                                        pageAnnoCount++;
                                        if (totalFindPages == 0)
                                            totalFindPages++;
                                    }

                                    // If we have results, we update the current find
                                    // position with the start index plus the length of the find 
                                    // (basically ensures that we don't search the same text twice
                                    // in subsequent calls to FindNext)
                                    _currentFindPos = results.StartIndex + findSearchString.Length;

                                   
                                    // The page is written back only on a hit, so a call that finds
                                    // nothing leaves the starting page unchanged.
                                    currentFindPage = thisFindPage;
                                }
                                else
                                {
                                    // If we've already done the whole document, then stop.
                                    if (finishedFileCheck)
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        totalAnnoCount += pageAnnoCount;
                                        pageAnnoCount = 0;
	                                    thisFindPage++;
	                                    thisFindPage %= doc.PageCount;
	                                    _currentFindPos = 0;

                                        if (thisFindPage == currentFindPage)
                                        {
                                            finishedFileCheck = true;
                                            stopFind = false;
                                        }
                                    }
                                }

                            } // End of using (PdfSearchResults results = currentPage.Search(this._currentFindPos, findSearchString, matchCase, wholeWord))
                        }
                    }
                    else
                    { // Else if the page has no characters to be worried about
                        // In Find Pages mode a page without text ends the search.
                        // finishedFileCheck is not set, so the completion call below is skipped.
                        if (StopOnLastPage)  {break;}
                        if (finishedFileCheck)
                        {
                            break;
                        }
                        else
                        {
	                        thisFindPage++;
						    thisFindPage %= doc.PageCount;
                        }

                        _currentFindPos = 0;

                        if (thisFindPage == currentFindPage)
                        {
                            finishedFileCheck = true;
                        }

                    }

                } // End of while (!stopFind)

                /* Call onFindText when search is complete. */
                if (finishedFileCheck && StopOnLastPage && foundSomething)
                {
                    // Page number -2 with a null page tells the handler that a Find Pages run has
                    // finished.
                    onFindText.Invoke(null, -2, 0, 0, stream);
                }

                // The matched text is returned only for a hit found before wrapping. An empty
                // string means nothing further was found.
                if (stopFind && !finishedFileCheck)
                {
                    return originalFindSearchString;
                }
                else
                {
                    return string.Empty;
                }

            } // End of using (PdfTextDocument doc = new PdfTextDocument(stream))

        } // End of FindNext(AtalaFileStream stream, string findText, bool matchCase, bool wholeWord, FindTextHandler onFindText, bool StopOnLastPage = false, bool UseRegEx = false)
    } // End of public class PdfDocumentSearch

} // End of Namespace Simple.ImageEdit

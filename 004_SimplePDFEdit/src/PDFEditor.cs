/*
 * Rotates or extracts PDF pages through the XCPro35_Defs library, which is driven by integer
 * document handles. RotatePages opens the input, changes each chosen page's rotation through
 * RotatePage and writes the result. ExtractPages turns a page string into a sorted list of page
 * numbers with GetPagesArray (which uses DoIntFilter). It then drops repeats with RemoveIdentity
 * and copies each page into a second, new document that is written out. Both public methods keep
 * the source handle in the shared field m_pdf and set it back to 0 after deleting it, so their
 * finally blocks never delete a handle twice.
 */
using System.Collections.Generic;

namespace Simple.PDFEdit {

    public class PDFEditor : FileEditor.FileBase {
        /// <summary>
        /// m_pdf is a library document handle where 0 means none is open; m_PagesCount is refreshed
        /// on every read of a document.
        /// </summary>
        private int m_pdf, m_PagesCount, m_FileSize;

        /// <summary>
        /// Rotate all pages or only Page OR Pages
        /// </summary>
        /// <param name="FileName">file input</param>
        /// <param name="ToOutput">file output</param>
        /// <param name="Angle">rotation (90, 180, -90, -180, ...)</param>
        /// <param name="Page">Single page 1st...</param>
        /// <param name="Pages">Pages array to rotate</param>
        /// <returns>true : if okay</returns>
        public bool RotatePages(string FileName, string ToOutput, int Angle, int Page, int[] Pages = null) {
            bool ret = false;
            string writeTarget;
            // When input and output are the same path, the document is written to a temp file
            // first and then moved over the output.
            if (FileName == ToOutput)
                writeTarget = FileFunctions.Files.TempFileExt(FileFunctions.FileTypes.GetFileExtension(ToOutput), "Example Vendor");
            else writeTarget = ToOutput;
            try {
                // new instance
                XCPro35_Defs.PXCp_Init(out m_pdf, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);

                XCPro35_Defs.PXCp_ReadDocumentW(m_pdf, FileName, 0);
                XCPro35_Defs.PXCp_GetPagesCount(m_pdf, out m_PagesCount);
                // Entries in Pages are passed to RotatePage as given, while Page is treated as
                // 1-based and converted by subtracting one; Page <= 0 rotates every page.
                if (Pages != null) {
                    foreach (int I in Pages)
                        RotatePage(m_pdf, I, Angle);
                }
                else {
                    if (Page <= 0) {
                        for (int I = 0; I < m_PagesCount; I++)
                            RotatePage(m_pdf, I, Angle);
                    }
                    else RotatePage(m_pdf, Page - 1, Angle);

                }
                XCPro35_Defs.PXCp_WriteDocumentW(m_pdf, writeTarget, XCPro35_Defs.PXCp_CreationDisposition.PXCp_CreationDisposition_Overwrite, 0);
                XCPro35_Defs.PXCp_Delete(m_pdf);
                // Clearing the handle here stops the finally block from deleting it a second time.
                m_pdf = 0;
                // overwrite output file with temp file
                if (writeTarget != ToOutput)
                    FileFunctions.Files.Move(writeTarget, ToOutput, true, false, false);


                ret = true;
            }

            catch {
            }
            finally {
                // Any exception is swallowed, so the method returns false, and an open handle is
                // still released here.
                if (m_pdf != 0) {
                    XCPro35_Defs.PXCp_Delete(m_pdf);
                    m_pdf = 0;
                }
            }

            return ret;
        }

        /// <summary>
        /// Adds Angle to the page's current rotation and returns the library's status code;
        /// RotatePages ignores that code.
        /// </summary>
        private int RotatePage(int pdf, int page, int Angle) {
            int iCurAngle = 0, result = 0;

            try {
                result = XCPro35_Defs.PXCp_PageGetRotate(pdf, page, out iCurAngle);
                Angle += iCurAngle;
                // Only one wrap is applied, for example a current 270 plus 90 gives 360, which
                // becomes 0.
                if (Angle >= 360)
                    Angle -= 360;
                result = XCPro35_Defs.PXCp_PageSetRotate(pdf, page, Angle);
            }

            catch {
                // A failure before any library call returned a status is reported as -1.
                if (result == 0)
                    result = -1;
            }
            return result;
        }

        /// <summary>
        /// Extract only pages (from Pages-string) to output file
        /// </summary>
        /// <param name="FileName">File input</param>
        /// <param name="ToOutput">File output</param>
        /// <param name="Pages">Range string, comma seperated, uses Dash - for pages range. Ex. 1-5, 9. 
        /// (page nr remain unchanged in input file)</param>
        /// <returns>true : if okay</returns>
        public bool ExtractPages(string FileName, string ToOutput, string Pages) {
            bool ret = false;
            int m_pdf_new = 0;
            try {

                m_FileSize = XCPro35_Defs.GetFileSize(FileName);

                // open
                XCPro35_Defs.PXCp_Init(out m_pdf, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);


                XCPro35_Defs.PXCp_ReadDocumentW(m_pdf, FileName, 0);
                XCPro35_Defs.PXCp_GetPagesCount(m_pdf, out m_PagesCount);


                // For "1-3, 9, 2" with 5 pages this gives 1,2,2,3,5, since 9 is clamped to 5, and
                // RemoveIdentity then makes it 1,2,3,5.
                int[] arrPagesToExtract = GetPagesArray(Pages, m_PagesCount);
                RemoveIdentity(ref arrPagesToExtract);
                int retErr;

                int nPages = arrPagesToExtract.Length;

                XCPro35_Defs.PXCp_Init(out m_pdf_new, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);


                // Each page becomes its own one-page range with 0-based bounds, so page 5 is
                // copied as StartPage = EndPage = 4.
                XCPro35_Defs.PXCp_CopyPageRange[] RangeStruct = new XCPro35_Defs.PXCp_CopyPageRange[arrPagesToExtract.Length];
                for (int i = 0; i < arrPagesToExtract.Length; i++) {
                    RangeStruct[i].StartPage = arrPagesToExtract[i] - 1;
                    RangeStruct[i].EndPage = arrPagesToExtract[i] - 1;
                    RangeStruct[i].InsertBefore = -1;
                }
                retErr = XCPro35_Defs.PXCp_InsertPagesTo(m_pdf, m_pdf_new,
                    RangeStruct,
                    arrPagesToExtract.Length, 0);
                // The early return still runs the finally block, which deletes both handles.
                if (retErr < 0)
                    return false;


                retErr = XCPro35_Defs.PXCp_WriteDocumentW(m_pdf_new, ToOutput, XCPro35_Defs.PXCp_CreationDisposition.PXCp_CreationDisposition_Overwrite, 0);

                XCPro35_Defs.PXCp_Delete(m_pdf);
                m_pdf = 0;
                ret = retErr >= 0;
            }
            catch {
                // Any failure is replaced by a plain Exception, so the original error is not
                // passed on to the caller.
                throw new System.Exception();

            }
            finally {
                if (m_pdf_new != 0)
                    XCPro35_Defs.PXCp_Delete(m_pdf_new);
                if (m_pdf != 0) {
                    XCPro35_Defs.PXCp_Delete(m_pdf);
                    m_pdf = 0;
                }
            }


            return ret;


        }

        private int[] GetPagesArray(string strPages, int max_value) {
            List<int> vRetList = new List<int>();
            int newVal;
            string[] strArrPages = strPages.Split(',');
            foreach (string str in strArrPages) {
                // Entries without a dash are single pages, clamped to the page count; an entry
                // with no digits is skipped.
                if (str.IndexOf('-') <= -1) {
                    newVal = DoIntFilter(str);

                    if (newVal > max_value)
                        newVal = max_value;
                    if (newVal > 0) vRetList.Add(newVal);

                }
                else {
                    // An entry whose end part is missing or has no digits, such as "3-", yields
                    // endPage 0 and adds no pages.
                    int strtPage = 0, endPage = 0;
                    string[] pagesArr = str.Split('-');
                    if (pagesArr.Length > 1) {
                        strtPage = DoIntFilter(pagesArr[0]);
                        if (strtPage > max_value)
                            strtPage = max_value;
                        endPage = DoIntFilter(pagesArr[1]);
                        if (endPage > max_value)
                            endPage = max_value;
                    }
                    if (endPage > 0) {
                        for (int j = strtPage; j <= endPage; j++) {
                            vRetList.Add(j);
                        }
                    }
                }
            }

            // Sorting places equal numbers next to each other, which RemoveIdentity relies on when
            // it removes repeats.
            vRetList.Sort();
            return vRetList.ToArray();
        }

        /// <summary>
        /// Expects a sorted array. The first pass counts the values that differ from their
        /// predecessor, and the second pass copies those values into an array of exactly that size.
        /// </summary>
        private void RemoveIdentity(ref int[] arr) {
            int LenWithIdentityVals = arr.Length;
            int[] arrNoDup;
            int arrLen = 1;
            for (int I = 1; I < LenWithIdentityVals; I++) {
                if (arr[I - 1] != arr[I])
                    arrLen++;
            }
            arrNoDup = new int[arrLen];
            arrNoDup[0] = arr[0];
            arrLen = 1;
            for (int I = 1; I < LenWithIdentityVals; I++) {
                if (arr[I - 1] != arr[I]) {
                    arrNoDup[arrLen] = arr[I];
                    arrLen++;
                }
            }
            arr = arrNoDup;
        }

        /// <summary>
        /// Keeps only the digits 0-9, so "a1b2" gives 12 and "-90" gives 90. A string with no
        /// digits gives 0, and a run of digits too long for an int makes int.Parse throw.
        /// </summary>
        private int DoIntFilter(string str) {
            int len = str.Length;
            string strRet = "";
            for (int i = 0; i < len; i++) {
                if (str[i] >= '0' && str[i] <= '9')
                    strRet += str[i];
            }
            if (strRet == "")
                strRet = "0";
            return int.Parse(strRet); // np only numeric
        }

    }
}

/*
 * Rotates or extracts pages of a PDF through handles opened with XCPro35_Defs.PXCp_Init and
 * released with PXCp_Delete, in finally blocks as well as after a successful write. RotatePages
 * reads a file, adds an angle to one page's current rotation and writes the result, going through
 * a temporary file when input and output are the same path. ExtractPages parses a page list such
 * as "1,3-5" with GetPagesArray, drops repeats with RemoveIdentity, and copies each listed page
 * into a second handle that is written to the output. The methods share the fields, and m_pdf is
 * set back to 0 after each delete so cleanup knows whether a handle remains.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Simple.FileFunctions;

namespace Simple.PDFEdit
{
    public class PDFTransforms
    {
        /// <summary>
        /// Handle of the source document; 0 means none is open, which the finally blocks test
        /// before deleting.
        /// </summary>
        private int m_pdf;
        private int m_PagesCount;
        private int m_FileSize;

        public bool RotatePages(string FileName ,string ToOutput , int Angle , int Page)
        {
            bool retVal = false;
            string TempFile;
            int ViewAngle = 0;
            // Reading and writing the same path is avoided by writing to a temporary file with the
            // same extension, then replacing the output with it.
            if (FileName == ToOutput)
            {
                TempFile = Files.TempFileExt(FileTypes.GetFileExtension(ToOutput), "Northwind Labs");
            }
            else
            {
                TempFile = ToOutput;
            }
            try
            {
                XCPro35_Defs.PXCp_Init(out m_pdf, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);
                XCPro35_Defs.PXCp_ReadDocumentW(m_pdf, FileName, 0);
                XCPro35_Defs.PXCp_GetPagesCount(m_pdf, out m_PagesCount);
                // Callers pass 1-based page numbers while the page calls take 0-based indices, so
                // page 1 becomes index 0.
                Page--;
                XCPro35_Defs.PXCp_PageGetRotate(m_pdf, Page , out ViewAngle );
                // The requested angle is added to the current one: 270 on a page already at 180
                // gives 450, reduced to 90.
                Angle = Angle + ViewAngle;
                if (Angle >= 360) Angle -= 360;
                XCPro35_Defs.PXCp_PageSetRotate(m_pdf, Page, Angle);
                XCPro35_Defs.PXCp_WriteDocumentW(m_pdf, TempFile, XCPro35_Defs.PXCp_CreationDisposition.PXCp_CreationDisposition_Overwrite, 0);
                XCPro35_Defs.PXCp_Delete(m_pdf);
                m_pdf = 0;
                // True only in the temporary-file case; the old output is deleted first because
                // File.Move does not overwrite an existing file.
                if (TempFile != ToOutput)
                {
                    System.IO.File.Delete(ToOutput);
                    System.IO.File.Move(TempFile, ToOutput);
                }
                // Any exception skips this, so callers get false with no cause.
                retVal = true;
            }
            catch
            {
            }
            finally
            {
                // Still needed when an exception struck between PXCp_Init and the delete in the
                // try block.
                if (m_pdf != 0) { XCPro35_Defs.PXCp_Delete(m_pdf); m_pdf = 0; }
            }
            return retVal;
        }

        public bool ExtractPages(string FileName, string ToOutput, string Pages)
        {
            bool retVal = false;
            int nPdfTarget = 0;
            try
            {
                m_FileSize = XCPro35_Defs.GetFileSize(FileName);
                XCPro35_Defs.PXCp_Init(out m_pdf, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);
                XCPro35_Defs.PXCp_ReadDocumentW(m_pdf, FileName, 0);
                XCPro35_Defs.PXCp_GetPagesCount(m_pdf, out m_PagesCount);

                // Pages are clamped to m_PagesCount and sorted, then duplicates are dropped, so
                // "3,1-3" yields {1,2,3}.
                int[] numPageList = GetPagesArray(Pages, m_PagesCount);
                RemoveIdentity(ref numPageList);

                // The second handle receives the copied pages and is deleted in finally whatever
                // the outcome.
                XCPro35_Defs.PXCp_Init(out nPdfTarget, XCPro35_Defs.g_RegKey, XCPro35_Defs.g_DevCode);

                XCPro35_Defs.PXCp_CopyPageRange[] ranges = new XCPro35_Defs.PXCp_CopyPageRange[numPageList.Length];
                for (int i = 0; i < numPageList.Length; i++)
                {
                    //by default, pdf documents starts from 0
                    ranges[i].StartPage = numPageList[i] - 1;
                    // Each range spans a single page, so pages land in the sorted order of
                    // numPageList.
                    ranges[i].EndPage = numPageList[i] - 1;
                    ranges[i].InsertBefore = -1;
                }
                XCPro35_Defs.PXCp_InsertPagesTo(m_pdf, nPdfTarget, ranges, numPageList.Length, 0);
                XCPro35_Defs.PXCp_WriteDocumentW(nPdfTarget, ToOutput, XCPro35_Defs.PXCp_CreationDisposition.PXCp_CreationDisposition_Overwrite, 0);
                XCPro35_Defs.PXCp_Delete(m_pdf);
                m_pdf = 0;
                retVal = true;
            }
            catch
            {
                // The finally block still deletes both handles before this exception leaves the
                // method.
                throw new Exception();
            }
            finally
            {
                if (nPdfTarget != 0) XCPro35_Defs.PXCp_Delete(nPdfTarget);
                if (m_pdf != 0) { XCPro35_Defs.PXCp_Delete(m_pdf); m_pdf = 0; }
            }

            return retVal;
        }

        /// <summary>
        /// Parses a list such as "1,3-5,2" into sorted page numbers, for example {1,2,3,4,5}.
        /// Numbers above max_value are clamped to it, unreadable single numbers are skipped, and
        /// unreadable range parts become 0.
        /// </summary>
        private int[] GetPagesArray(string strPages , int max_value)
        {
            List<int> arr = new List<int>();
            string[] page_tmp = strPages.Split(',');
            int pagenum;
            foreach (string str in page_tmp)
            {
                if (str.IndexOf('-') > -1)
                {
                    int rangeStart = 0, rangeEnd = 0;
                    // "2-4" splits into "2" and "4"; with more dashes only the first two parts are
                    // read.
                    string[] rangeParts = str.Split('-');
                    if (rangeParts.Length > 1)
                    {
                        rangeStart = DoIntFilter(rangeParts[0]);
                        if (rangeStart > max_value) rangeStart = max_value;
                        rangeEnd = DoIntFilter(rangeParts[1]);
                        if (rangeEnd > max_value) rangeEnd = max_value;
                    }
                    // A range ending at 0 adds nothing, and so does one whose start exceeds its
                    // end, such as "5-3", since the loop never runs.
                    if (rangeEnd > 0)
                        for (int n = rangeStart; n <= rangeEnd; n++)
                        {
                            arr.Add(n);
                        }
                }
                else
                {
                    pagenum = DoIntFilter(str);
                    if (pagenum > max_value) pagenum = max_value;
                    if (pagenum > 0) arr.Add(pagenum);
                }
            }
            arr.Sort();
            return arr.ToArray();
        }

        /// <summary>
        /// Expects a sorted array. The first pass counts distinct values into sp, and the second
        /// copies each value that differs from its predecessor: {1,2,2,3} gives sp 3 and {1,2,3}.
        /// </summary>
        private void RemoveIdentity(ref int[] arr)
        {
            int size = arr.Length;
            int[] res;
            int sp = 1;
            for (int i = 1; i < size; i++)
            {
                if (arr[i - 1] != arr[i]) sp++;
            }
            res = new int[sp];
            res[0] = arr[0];
            sp = 1;
            for (int i = 1; i < size; i++)
            {
                if (arr[i - 1] != arr[i])
                {
                    res[sp] = arr[i];
                    sp++;
                }
            }
            arr = res;
        }

        /// <summary>
        /// Keeps only ASCII digits before parsing, so " 1a2" gives 12 and "x" gives 0.
        /// </summary>
        private int DoIntFilter(string str)
        {
            int size = str.Length;
            string str1 = "";
            for (int i = 0; i < size; i++)
            {
                if ((str[i] >= '0') && (str[i] <= '9'))
                    str1 += str[i];
            }
            // An empty string would make int.Parse throw; 0 is what callers treat as no page.
            if (str1 == "") str1 = "0";
            return int.Parse(str1);
        }
    }
}

/*
 * Describes a page selection as pairs of file name and zero-based frame, serializable as a unit.
 * PageSelection keeps the pairs in Items and their frames in Pages at matching indexes, and
 * SourceFile names the file only when all pairs share it.
 */
using Simple.FileFunctions;
using System;
using System.Collections.Generic;
using System.IO;

namespace Simple.FileEditor
{
    [Serializable()]
    public class FileFramePair
    {
        private string _fileName;
        private int _frame;

        public FileFramePair(string fileName, int frame)
        { _fileName = fileName; _frame = frame; }

        public string FileName { get { return _fileName; } set { _fileName = value; } }
        public int Frame { get { return _frame; } set { _frame = value; } }

        /// <summary>
        /// Returns just the name part of the path, e.g. C:\scans\a.tif gives a.tif.
        /// </summary>
        public override string ToString()
        { return Path.GetFileName(_fileName); }
    }

    [Serializable()]
    public class PageSelection
    {
        public List<FileFramePair> Items;
        public int[] Pages;
        public string SourceFile = string.Empty;


        public PageSelection()
        { }

        /// <summary>
        /// A null or empty list leaves Items and Pages null and SourceFile empty. Otherwise
        /// SourceFile starts as the first pair's file and is blanked once any pair names another,
        /// e.g. (a,0), (a,2), (b,1) give Pages {0, 2, 1} and an empty SourceFile.
        /// </summary>
        public PageSelection(params FileFramePair[] pageList)
        {
            if (pageList == null)
            {
                SourceFile = string.Empty;
                Pages = null;
                Items = null;
                return;
            }

            if (pageList.Length == 0)
            {
                SourceFile = string.Empty;
                Pages = null;
                Items = null;
                return;
            }

            Items = new List<FileFramePair>();
            Pages = new int[pageList.Length];
            SourceFile = pageList[0].FileName;

            int i = 0;
            foreach (FileFramePair ffp in pageList)
            {
                if (ffp.FileName != pageList[0].FileName)
                    SourceFile = "";

                Items.Add(ffp);
                Pages[i++] = ffp.Frame;
            }
        }
    }
}

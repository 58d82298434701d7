using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

using SimpleShared.Utils;

namespace SimpleSend.BLL
{
    /// <summary>
    /// Files of one folder that match Mask. With LoadFilesFromIndex those files are index files: each
    /// line names a file (relative names under Options.Prefix), and the set holds the named files, each
    /// index file after its own.
    /// </summary>
    public class CFileSet
    {
        List<CFileInfo> m_lstFileInfos = new List<CFileInfo>();

        public class CFileInfo
        {
            public CFileInfo(string sFullPath)
            {
                FullPath = sFullPath;
            }

            public string FullPath { get; private set; }
        }

        public CFileSet()
        {
            Mask = "*";
            Options = new CFileSetOptions();
        }

        public string Name { get; set; }

        public string Folder { get; set; }

        public string Mask { get; set; }

        public CFileSetOptions Options { get; set; }

        [XmlIgnore]
        public List<CFileInfo> FileInfos
        {
            get { return m_lstFileInfos; }
        }

        [XmlIgnore]
        public List<string> FileNames
        {
            get { return m_lstFileInfos.ConvertAll(delegate(CFileInfo info) { return info.FullPath; }); }
        }

        /// <summary>Bytes of the listed files that exist.</summary>
        [XmlIgnore]
        public long Size
        {
            get
            {
                long lSize = 0;
                foreach (CFileInfo info in m_lstFileInfos)
                {
                    if (File.Exists(info.FullPath))
                    {
                        lSize += new FileInfo(info.FullPath).Length;
                    }
                }
                return lSize;
            }
        }

        /// <summary>
        /// Lists the files anew; a lock file (RegSettings.StopFileName) is never part of the set.
        /// </summary>
        public void RefreshFiles()
        {
            m_lstFileInfos.Clear();
            string sFolder = StringHelper.ReplaceStrings(StringHelper.ReplaceJalnoNixFolders(Folder));
            if (!Directory.Exists(sFolder))
            {
                return;
            }

            string[] files = Directory.GetFiles(sFolder, Mask);
            Array.Sort(files, StringComparer.Ordinal);
            foreach (string sFile in files)
            {
                if (Path.GetFileName(sFile) == RegSettings.Instance.StopFileName)
                {
                    continue;
                }

                if (Options.LoadFilesFromIndex)
                {
                    string sPrefix = StringHelper.ReplaceJalnoNixFolders(Options.Prefix);
                    foreach (string sLine in File.ReadAllLines(sFile))
                    {
                        if (sLine.Trim().Length > 0)
                        {
                            m_lstFileInfos.Add(new CFileInfo(Path.Combine(sPrefix, sLine.Trim())));
                        }
                    }
                }
                m_lstFileInfos.Add(new CFileInfo(sFile));
            }
        }
    }

    public class CFileSetOptions
    {
        public CFileSetOptions()
        {
            Prefix = string.Empty;
            MovePath = string.Empty;
        }

        public bool LoadFilesFromIndex { get; set; }

        /// <summary>Folder of the files an index names.</summary>
        public string Prefix { get; set; }

        /// <summary>Take and honour lock files in the folders read.</summary>
        public bool UseStopFiles { get; set; }

        /// <summary>Wait for listed files that are not there yet.</summary>
        public bool WaitOnFiles { get; set; }

        public bool MoveFiles { get; set; }

        public string MovePath { get; set; }

        public bool RemoveFiles { get; set; }
    }
}

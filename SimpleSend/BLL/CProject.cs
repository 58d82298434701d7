using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace SimpleSend.BLL
{
    /// <summary>
    /// A SimpleSend project: its schedule, file sets, transfers and log options, kept as an XML file.
    /// </summary>
    [XmlRoot("Project")]
    public class CProject
    {
        List<CFileSet> m_lstFileSets = new List<CFileSet>();
        List<CFtpTransfer> m_lstFtpTransfers = new List<CFtpTransfer>();
        List<CEMailTransfer> m_lstEMailTransfers = new List<CEMailTransfer>();
        List<CAutomailer> m_lstAutomailers = new List<CAutomailer>();
        List<CFileSync> m_lstFileSyncs = new List<CFileSync>();

        public CProject()
        {
            StartTime = DateTime.Now;
            Interval = 1;
            HoursMins = "Mins";
            Frequency = "Daily";
            Options = new CProjectOptions();
        }

        /// <summary>
        /// Reads the project file. encrypt tells whether the file was stored encrypted; the files
        /// read here are plain XML.
        /// </summary>
        public static CProject Open(string sFileName, ref bool encrypt)
        {
            CProject project;
            using (FileStream stream = File.OpenRead(sFileName))
            {
                project = (CProject)new XmlSerializer(typeof(CProject)).Deserialize(stream);
            }
            project.FileName = sFileName;
            encrypt = false;
            return project;
        }

        [XmlIgnore]
        public string FileName { get; set; }

        public DateTime StartTime { get; set; }

        /// <summary>Repeat interval, in the unit HoursMins names ("Hours" or "Mins").</summary>
        public long Interval { get; set; }

        public string HoursMins { get; set; }

        /// <summary>Daily, Mon-Fri, Weekly or Monthly.</summary>
        public string Frequency { get; set; }

        public bool MoreThanDaily { get; set; }

        public CProjectOptions Options { get; set; }

        [XmlElement("FileSet")]
        public List<CFileSet> FileSets
        {
            get { return m_lstFileSets; }
        }

        [XmlElement("FtpTransfer")]
        public List<CFtpTransfer> FTPTransfers
        {
            get { return m_lstFtpTransfers; }
        }

        [XmlElement("EMailTransfer")]
        public List<CEMailTransfer> EMailTransfers
        {
            get { return m_lstEMailTransfers; }
        }

        [XmlElement("Automailer")]
        public List<CAutomailer> Automailers
        {
            get { return m_lstAutomailers; }
        }

        [XmlElement("FileSync")]
        public List<CFileSync> FileSyncs
        {
            get { return m_lstFileSyncs; }
        }

        [XmlIgnore]
        public long SizeAllFileSets
        {
            get
            {
                long lSize = 0;
                foreach (CFileSet fileSet in m_lstFileSets)
                {
                    lSize += fileSet.Size;
                }
                return lSize;
            }
        }

        public CFileSet GetFileSetByName(string sName)
        {
            return m_lstFileSets.Find(delegate(CFileSet fileSet) { return fileSet.Name == sName; });
        }
    }

    public class CProjectOptions
    {
        /// <summary>Log file of the runs; folder keywords and environment variables are replaced.</summary>
        public string LogFile { get; set; }

        /// <summary>Each run writes a new log instead of appending to it.</summary>
        public bool OverwriteLog { get; set; }
    }
}

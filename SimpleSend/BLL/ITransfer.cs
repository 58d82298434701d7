/*
 * Defines what every transfer offers and the plumbing the transfers share. Each transfer holds
 * items that name a file set and a destination. It resolves those sets by name through a
 * CFileSetExtracter, whose GetFileSetEvent the caller answers, and reports outcomes through single
 * handlers set by the SetHandler methods. A caller wires the event and the handlers, reads
 * TransferItems so each item's FileSet is filled, then calls ProcessTransfer per item. A transfer
 * whose TransferItems is null works from the list of file sets passed to ProcessTransfer instead.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

using SimpleSend.Utils.Network;

namespace SimpleSend.BLL
{
    public delegate void UploadedFileDelegate(object sender, UploadedFileEventArgs e);

    public delegate void TransferErrorFileDelegate(object sender, TransferErrorFileEventArgs e);

    /// <summary>
    /// One transfer of a project: sends its items' file sets and reports each file through the handlers.
    /// </summary>
    public interface ITransfer
    {
        string Name { get; }
        string TransferLogName { get; }
        long Size { get; }
        /// <summary>The file sets to send and where; null for a transfer that works on all file sets.</summary>
        List<CTransferItem> TransferItems { get; }
        /// <summary>
        /// Answer its GetFileSetEvent before reading TransferItems or Size, or every item's FileSet
        /// is set to null.
        /// </summary>
        CFileSetExtracter FileSetExtracter { get; }

        /// <summary>
        /// Each setter replaces the stored handler rather than adding one, so only the last handler
        /// set is called.
        /// </summary>
        void SetHandlerFileUploaded(UploadedFileDelegate handler);
        void SetHandlerFileNotUploaded(UploadedFileDelegate handler);
        void SetHandlerFileDownloaded(UploadedFileDelegate handler);
        void SetHandlerRemoteFileRemoved(UploadedFileDelegate handler);
        void SetHandlerTransferError(TransferErrorFileDelegate handler);

        /// <summary>
        /// item should come from TransferItems, so that its FileSet is already resolved.
        /// </summary>
        void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets);
    }

    /// <summary>
    /// A file set, by name in the project file, and its destination (folder or addresses).
    /// </summary>
    public class CTransferItem
    {
        [XmlAttribute("FileSet")]
        public string FileSetName { get; set; }

        [XmlAttribute]
        public string Destination { get; set; }

        /// <summary>
        /// Not stored in the project file. It is set on every read of TransferItems and is null
        /// when no set of that name is found.
        /// </summary>
        [XmlIgnore]
        public CFileSet FileSet { get; set; }
    }

    /// <summary>
    /// Finds a file set by name through whoever answers GetFileSetEvent (the project being run).
    /// </summary>
    public class CFileSetExtracter
    {
        public delegate void GetFileSetEventDelegate(object sender, CGetFileSetEventArgs e);

        public event GetFileSetEventDelegate GetFileSetEvent;

        /// <summary>
        /// Returns null when there is no subscriber or none sets FileSet. With several subscribers,
        /// the last one to set FileSet decides the result.
        /// </summary>
        public CFileSet GetFileSet(string sFileSetName)
        {
            CGetFileSetEventArgs e = new CGetFileSetEventArgs(sFileSetName);
            if (GetFileSetEvent != null)
            {
                GetFileSetEvent(this, e);
            }
            return e.FileSet;
        }
    }

    public class CGetFileSetEventArgs : EventArgs
    {
        public CGetFileSetEventArgs(string sFileSetName)
        {
            FileSetName = sFileSetName;
        }

        public string FileSetName { get; private set; }

        public CFileSet FileSet { get; set; }
    }

    /// <summary>A file sent (FileName a path) or a message sent (FileName the addresses).</summary>
    public class UploadedFileEventArgs : EventArgs
    {
        public UploadedFileEventArgs(string sFileName, Exception ex)
        {
            FileName = sFileName;
            // Raise always passes null here.
            Ex = ex;
        }

        public string FileName { get; private set; }

        public Exception Ex { get; private set; }
    }

    /// <summary>A failure: a message to EmailTo, or the files in FileName (several joined by '|').</summary>
    public class TransferErrorFileEventArgs : EventArgs
    {
        public TransferErrorFileEventArgs(string sEmailTo, string sFileName, Exception ex)
        {
            EmailTo = sEmailTo;
            FileName = sFileName;
            Ex = ex;
        }

        public string EmailTo { get; private set; }

        public string FileName { get; private set; }

        public Exception Ex { get; private set; }
    }

    /// <summary>
    /// What the transfers share: name, items from the project file, handlers.
    /// </summary>
    public abstract class CTransfer : ITransfer
    {
        /// <summary>
        /// Items has no setter, so XmlSerializer fills this list from the Item elements through the
        /// getter.
        /// </summary>
        List<CTransferItem> m_lstItems = new List<CTransferItem>();
        CFileSetExtracter m_extracter = new CFileSetExtracter();

        UploadedFileDelegate m_fileUploaded;
        UploadedFileDelegate m_fileNotUploaded;
        UploadedFileDelegate m_fileDownloaded;
        UploadedFileDelegate m_remoteFileRemoved;
        TransferErrorFileDelegate m_transferError;

        [XmlAttribute]
        public string Name { get; set; }

        [XmlElement("Item")]
        public List<CTransferItem> Items
        {
            get { return m_lstItems; }
        }

        [XmlIgnore]
        public abstract string TransferLogName { get; }

        [XmlIgnore]
        public CFileSetExtracter FileSetExtracter
        {
            get { return m_extracter; }
        }

        /// <summary>The items, each with its file set looked up by name.</summary>
        [XmlIgnore]
        public virtual List<CTransferItem> TransferItems
        {
            get
            {
                // Every read looks each set up again, while the same list and item objects are
                // returned each time.
                foreach (CTransferItem item in m_lstItems)
                {
                    item.FileSet = m_extracter.GetFileSet(item.FileSetName);
                }
                return m_lstItems;
            }
        }

        [XmlIgnore]
        public long Size
        {
            get
            {
                long lSize = 0;
                // A null TransferItems counts as no items, giving 0, and an unresolved set adds 0.
                // For instance, sets of 1000 and 500 bytes give 1500.
                foreach (CTransferItem item in TransferItems ?? new List<CTransferItem>())
                {
                    lSize += item.FileSet == null ? 0 : item.FileSet.Size;
                }
                return lSize;
            }
        }

        public void SetHandlerFileUploaded(UploadedFileDelegate handler)
        {
            m_fileUploaded = handler;
        }

        public void SetHandlerFileNotUploaded(UploadedFileDelegate handler)
        {
            m_fileNotUploaded = handler;
        }

        public void SetHandlerFileDownloaded(UploadedFileDelegate handler)
        {
            m_fileDownloaded = handler;
        }

        public void SetHandlerRemoteFileRemoved(UploadedFileDelegate handler)
        {
            m_remoteFileRemoved = handler;
        }

        public void SetHandlerTransferError(TransferErrorFileDelegate handler)
        {
            m_transferError = handler;
        }

        public abstract void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets);

        protected void OnFileUploaded(string sFileName)
        {
            Raise(m_fileUploaded, sFileName);
        }

        protected void OnFileNotUploaded(string sFileName)
        {
            Raise(m_fileNotUploaded, sFileName);
        }

        protected void OnFileDownloaded(string sFileName)
        {
            Raise(m_fileDownloaded, sFileName);
        }

        protected void OnTransferError(string sEmailTo, string sFileName, Exception ex)
        {
            if (m_transferError != null)
            {
                m_transferError(this, new TransferErrorFileEventArgs(sEmailTo, sFileName, ex));
            }
        }

        void Raise(UploadedFileDelegate handler, string sFileName)
        {
            if (handler != null)
            {
                handler(this, new UploadedFileEventArgs(sFileName, null));
            }
        }

        protected static void Report(ReportProgressDelegate progress, string sFileName, long lSize, long lSent)
        {
            if (progress != null)
            {
                CUploadState state = new CUploadState(sFileName, lSize, lSent);
                // A zero-size file reports 100 directly. Otherwise the value is CUploadState's
                // PercentDone cast to int.
                progress(lSize == 0 ? 100 : (int)state.PercentDone, state);
            }
        }
    }
}

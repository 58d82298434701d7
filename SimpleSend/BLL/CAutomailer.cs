using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;

using SimpleSend.Utils.Network;

namespace SimpleSend.BLL
{
    /// <summary>
    /// Mails each address in To, after the transfers, a message listing the files of every file set
    /// of the run. It has no items: it works on all the file sets it is given.
    /// </summary>
    public class CAutomailer : CMailTransfer
    {
        [XmlAttribute]
        public string To { get; set; }

        public override string TransferLogName
        {
            get { return string.Format("Automailer {0} through {1}", Name, Server); }
        }

        [XmlIgnore]
        public override List<CTransferItem> TransferItems
        {
            get { return null; }
        }

        public override void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets)
        {
            StringBuilder body = new StringBuilder(Body);
            foreach (CFileSet fileSet in lstFileSets)
            {
                body.AppendFormat("\r\n{0}:\r\n", fileSet.Name);
                foreach (string sFile in fileSet.FileNames)
                {
                    body.AppendFormat("  {0}\r\n", sFile);
                }
            }

            foreach (string sAddress in (To ?? string.Empty).Split(new char[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                try
                {
                    Send(sAddress, body.ToString(), new string[0]);
                    OnFileUploaded(sAddress.Trim());
                }
                catch (Exception e)
                {
                    OnTransferError(sAddress.Trim(), string.Empty, e);
                }
            }
        }
    }
}

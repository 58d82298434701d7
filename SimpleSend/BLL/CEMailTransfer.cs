/*
 * Sends files by SMTP. CMailTransfer holds the server, port, sender, subject and text, and its
 * Send builds one message for a list of addresses with the given attachments. CEMailTransfer calls
 * Send once per item with the item's files that exist on disk. It then reports each file and the
 * addresses as uploaded, or one error for all of them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;
using System.Xml.Serialization;

using SimpleSend.Utils.Network;

namespace SimpleSend.BLL
{
    /// <summary>
    /// What the mailing transfers share: the SMTP server and the message's sender, subject and text.
    /// </summary>
    public abstract class CMailTransfer : CTransfer
    {
        protected CMailTransfer()
        {
            // Port 25 is the standard SMTP port. Subject and Body start empty, so a project file
            // that omits them still gives a message with an empty subject and text.
            Port = 25;
            Subject = string.Empty;
            Body = string.Empty;
        }

        [XmlAttribute]
        public string Server { get; set; }

        [XmlAttribute]
        public int Port { get; set; }

        [XmlAttribute]
        public string From { get; set; }

        [XmlAttribute]
        public string Subject { get; set; }

        public string Body { get; set; }

        /// <summary>Sends a message to the addresses in sTo (separated by ';' or ',').</summary>
        protected void Send(string sTo, string sBody, IEnumerable<string> attachments)
        {
            // The message and the client are disposed whether sending ends or fails, which also
            // releases the attachment files opened below.
            using (MailMessage message = new MailMessage())
            using (SmtpClient client = new SmtpClient(Server, Port))
            {
                message.From = new MailAddress(From);
                // Empty entries between separators are dropped, so "a@x;,b@x" gives two
                // recipients.
                foreach (string sAddress in sTo.Split(new char[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    message.To.Add(sAddress.Trim());
                }
                message.Subject = Subject;
                message.Body = sBody;
                foreach (string sFile in attachments)
                {
                    message.Attachments.Add(new Attachment(sFile));
                }
                // Any failure to build or send the message leaves as an exception for the caller
                // to catch.
                client.Send(message);
            }
        }
    }

    /// <summary>
    /// Mails each item's file set, attached to one message, to the item's Destination addresses.
    /// </summary>
    public class CEMailTransfer : CMailTransfer
    {
        public override string TransferLogName
        {
            get { return string.Format("E-mail transfer {0} through {1}", Name, Server); }
        }

        public override void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets)
        {
            // Only files present on disk are attached, in the file set's order.
            List<string> files = item.FileSet.FileNames.FindAll(File.Exists);
            // With no file present, no message is sent and nothing is reported.
            if (files.Count == 0)
            {
                return;
            }

            try
            {
                Send(item.Destination, Body, files);
            }
            catch (Exception e)
            {
                // One error stands for the whole message: the files are joined into one FileName
                // such as "a.txt|b.txt", and none of them is reported as uploaded.
                OnTransferError(string.Empty, string.Join("|", files), e);
                return;
            }

            // Success is reported once per attached file and then once with the addresses, so a
            // handler gets files.Count + 1 events.
            foreach (string sFile in files)
            {
                OnFileUploaded(sFile);
            }
            OnFileUploaded(item.Destination);
        }
    }
}

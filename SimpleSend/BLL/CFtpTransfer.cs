/*
 * Uploads files over FTP with FtpWebRequest. For each item it tries to create the Destination
 * folder, then stores every existing file of the set there under its own file name. Send builds
 * one request per command from Host, Port, the credentials and the passive setting. It logs the
 * command and the server's reply through LoggingEvent and turns a WebException into an
 * FtpException carrying the reply code. A failed upload is reported for that file and the loop
 * continues.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Xml.Serialization;

using FtpLib;
using SimpleSend.Utils.Network;

namespace SimpleSend.BLL
{
    /// <summary>
    /// Uploads each item's file set into the item's Destination folder on an FTP server.
    /// </summary>
    public class CFtpTransfer : CTransfer
    {
        public CFtpTransfer()
        {
            // 21 is the standard FTP control port, and passive mode is the default.
            Port = 21;
            Passive = true;
        }

        /// <summary>Each command sent and each server reply.</summary>
        public event EventHandler<BrowserLoggingEventArgs> LoggingEvent;

        [XmlAttribute]
        public string Host { get; set; }

        [XmlAttribute]
        public int Port { get; set; }

        [XmlAttribute]
        public string User { get; set; }

        [XmlAttribute]
        public string Password { get; set; }

        [XmlAttribute]
        public bool Passive { get; set; }

        public override string TransferLogName
        {
            get { return string.Format("FTP transfer {0} to {1}", Name, Host); }
        }

        public override void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets)
        {
            // Leading and trailing slashes are dropped, so "/in/" becomes "in", and a null or
            // empty Destination uploads with no folder in the path.
            string sFolder = (item.Destination ?? string.Empty).Trim('/');
            if (sFolder.Length > 0)
            {
                try
                {
                    Send(WebRequestMethods.Ftp.MakeDirectory, sFolder, null);
                }
                catch (FtpException)
                {
                    // the folder is there already, or the uploads below report what is wrong
                }
            }

            foreach (string sFile in item.FileSet.FileNames)
            {
                if (!File.Exists(sFile))
                {
                    continue;
                }

                try
                {
                    Send(WebRequestMethods.Ftp.UploadFile, (sFolder.Length > 0 ? sFolder + "/" : string.Empty) + Path.GetFileName(sFile), sFile);
                    OnFileUploaded(sFile);
                    // An upload either succeeds whole or throws, so progress reports the file as
                    // fully sent.
                    Report(progress, sFile, new FileInfo(sFile).Length, new FileInfo(sFile).Length);
                }
                catch (FtpException e)
                {
                    // Only FtpException is caught here, so any other exception leaves
                    // ProcessTransfer and ends this item's loop.
                    OnTransferError(string.Empty, sFile, e);
                }
            }
        }

        /// <summary>Runs one command on a remote path, uploading sLocalFile for STOR.</summary>
        void Send(string sMethod, string sPath, string sLocalFile)
        {
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(new UriBuilder("ftp", Host, Port, sPath).Uri);
            request.Method = sMethod;
            request.UsePassive = Passive;
            // Without a User no credentials are set, leaving FtpWebRequest's default anonymous
            // login.
            if (!string.IsNullOrEmpty(User))
            {
                request.Credentials = new NetworkCredential(User, Password);
            }
            Log(sMethod + " " + sPath, LogSide.Client);

            try
            {
                // The file is written to the request stream before GetResponse, which completes
                // the command and returns the server's final reply.
                if (sLocalFile != null)
                {
                    using (Stream stream = request.GetRequestStream())
                    using (FileStream file = File.OpenRead(sLocalFile))
                    {
                        file.CopyTo(stream);
                    }
                }
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                    Log(response.StatusDescription, LogSide.Server);
                }
            }
            catch (WebException e)
            {
                // If the server answered, its status text and code go into the FtpException.
                // Without a response, the exception's message and code 0 are used.
                FtpWebResponse response = e.Response as FtpWebResponse;
                string sReply = (response != null ? response.StatusDescription : e.Message).Trim();
                Log(sReply, LogSide.Server);
                throw new FtpException(response != null ? (int)response.StatusCode : 0, sMethod, sReply);
            }
        }

        void Log(string sText, LogSide side)
        {
            if (LoggingEvent != null)
            {
                LoggingEvent(this, new BrowserLoggingEventArgs((sText ?? string.Empty).Trim(), side));
            }
        }
    }
}

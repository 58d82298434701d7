/*
 * Synchronises one item's file set with a destination folder by last write time. For each source
 * file that exists, it compares the file's UTC write time with the copy in the folder and copies
 * toward the older side. It reports the file as downloaded, uploaded or not uploaded. Each file is
 * handled on its own, so a failure on one is reported and the loop goes on.
 */
using System;
using System.Collections.Generic;
using System.IO;

using SimpleSend.Utils.Network;
using SimpleShared.Utils;

namespace SimpleSend.BLL
{
    /// <summary>
    /// Keeps a destination folder in step with a file set: a file missing or older there is copied to
    /// it, one newer there is copied back, one the same is left (not uploaded).
    /// </summary>
    public class CFileSync : CTransfer
    {
        public override string TransferLogName
        {
            get { return "File sync " + Name; }
        }

        public override void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets)
        {
            // The destination goes through the same two StringHelper replacements as a file set's
            // Folder.
            string sFolder = StringHelper.ReplaceStrings(StringHelper.ReplaceJalnoNixFolders(item.Destination));
            foreach (string sFile in item.FileSet.FileNames)
            {
                try
                {
                    if (!File.Exists(sFile))
                    {
                        continue;
                    }

                    Directory.CreateDirectory(sFolder);
                    string sTarget = Path.Combine(sFolder, Path.GetFileName(sFile));
                    DateTime source = File.GetLastWriteTimeUtc(sFile);
                    // A missing target counts as DateTime.MinValue, so it is always older and the
                    // source is copied out.
                    DateTime target = File.Exists(sTarget) ? File.GetLastWriteTimeUtc(sTarget) : DateTime.MinValue;

                    if (target > source)
                    {
                        // The newer copy in the folder overwrites the source file.
                        File.Copy(sTarget, sFile, true);
                        OnFileDownloaded(sFile);
                    }
                    else if (target == source && new FileInfo(sTarget).Length == new FileInfo(sFile).Length)
                    {
                        // Equal times with equal lengths count as the same file. Equal times with
                        // different lengths fall to the copy below.
                        OnFileNotUploaded(sFile);
                    }
                    else
                    {
                        File.Copy(sFile, sTarget, true);
                        OnFileUploaded(sFile);
                    }
                    // Reached only when no exception occurs; both size and sent are the file's
                    // length, so each file reports as fully done.
                    Report(progress, sFile, new FileInfo(sFile).Length, new FileInfo(sFile).Length);
                }
                catch (Exception e)
                {
                    OnTransferError(string.Empty, sFile, e);
                }
            }
        }
    }
}

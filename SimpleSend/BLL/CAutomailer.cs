using System;
using System.Collections.Generic;

using SimpleSend.Utils.Network;

namespace SimpleSend.BLL
{
    public class CAutomailer : CTransfer
    {
        public override string TransferLogName
        {
            get { return Name; }
        }

        public override void ProcessTransfer(ReportProgressDelegate progress, CTransferItem item, bool bService, List<CFileSet> lstFileSets)
        {
            throw new NotImplementedException();
        }
    }
}

// Stand-in for ExchangeBackup.Session, the Exchange backup agent's session object (a host program: Exchange
// and its agent service are not here). It opens no Exchange server: Open records the failure, browsing returns
// no nodes, and a backup or restore finishes at once with the error that no Exchange server is reachable.
using System;

namespace ExchangeBackup
{
    public class Session : MarshalByRefObject
    {
        private const string NoExchange = "No Exchange server is reachable from this machine.";
        private string[] nodeList = new string[0];

        public bool IsOpened { get; private set; }
        public string SessionError { get; set; } = "";
        public bool isProcessRunning { get; private set; }
        public string[] getNodeList { get { return nodeList; } }

        public bool isBackupRunning { get; private set; }
        public bool isBackupSuccess { get; private set; }
        public bool hasBackupErrors { get; set; }
        public string BackupErrorMessage { get; set; } = "";
        public bool hasBackupWarning { get; set; }
        public string BackupWarningMessage { get; set; } = "";
        public double SubObjectCount { get; set; }
        public double SubObjectDoneCount { get; set; }
        public string CBackupObject { get; set; } = "";

        public bool isRestoreRunning { get; private set; }
        public bool isRestoreSuccess { get; private set; }
        public bool hasRestoreErrors { get; set; }
        public string RestoreErrorMessage { get; set; } = "";
        public string RestoreRecoverableError { get; set; }

        public void Open(string fqdn, string domain, string user, string password)
        {
            IsOpened = false;
            SessionError = NoExchange + " (" + fqdn + ")";
        }

        public void GetChildNodes(string strNodeType, string strNodeName)
        {
            nodeList = new string[0];
            isProcessRunning = false;
            if (!IsOpened) SessionError = NoExchange;
        }

        public string getBackupInfo()
        {
            return CBackupObject;
        }

        public void initiateBackup(string strNodeType, string strNodeName, string strSaveNode, string TempPath, string strBackupPath, bool oMode, long SetID, string mdbPath, string exList)
        {
            CBackupObject = strNodeName;
            SubObjectCount = 0;
            SubObjectDoneCount = 0;
            isBackupSuccess = false;
            hasBackupErrors = true;
            BackupErrorMessage = NoExchange;
            isBackupRunning = false;
        }

        public void cancelBackup()
        {
            isBackupRunning = false;
        }

        public bool startRestore(string strRestorePath, bool rOverwrite)
        {
            initiateRestore(strRestorePath, rOverwrite);
            return isRestoreSuccess;
        }

        public void initiateRestore(string strRestorePath, bool ROverwrite)
        {
            isRestoreSuccess = false;
            hasRestoreErrors = true;
            RestoreErrorMessage = NoExchange + " Item: " + strRestorePath;
            isRestoreRunning = false;
        }

        public void cancelRestore()
        {
            isRestoreRunning = false;
        }
    }
}

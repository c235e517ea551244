// Stand-in for RBExch2010.session, the maker's Exchange 2010+ mailbox library (a host: Exchange is not here).
// It finds no Exchange server: GetExchangeServers returns "" with the reason in Messages(), and a restore ends
// at once with that error.
using System;

namespace RBExch2010
{
    public class session
    {
        private const string NoExchange = "No Exchange server is reachable from this machine.";
        private string messages = "";
        private string error = "";
        private bool restoreSuccess;

        public bool IsRestore { get; set; }
        public string RestoreLog { get; set; } = "";
        public string SessionLog { get; set; } = "";
        public string ExchServerName { get; set; } = "";
        public string ExchUsername { get; set; } = "";
        public string ExchPassword { get; set; } = "";
        public string ExchTemp { get; set; } = "";
        public int LogLevel { get; set; }
        public string Version { get; set; } = "";
        public bool hasRestoreErrors { get; set; }

        public string GetExchangeServers()
        {
            messages = NoExchange + " (" + ExchServerName + ")";
            return "";
        }

        public string[] getmailboxes(string sNodeName, string sExchPath)
        {
            messages = NoExchange;
            return new string[0];
        }

        public string Messages()
        {
            return messages;
        }

        public string sessionerror()
        {
            return error;
        }

        public void StartRestore(string sExchItem, string sItem, string sFile)
        {
            restoreSuccess = false;
            hasRestoreErrors = true;
            error = NoExchange + " Item: " + sExchItem;
        }

        public bool isRestoreRunning()
        {
            return false;
        }

        public bool isRestoreSucessful()
        {
            return restoreSuccess;
        }
    }
}

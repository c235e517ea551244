using System;
using System.IO;

namespace lanriVik
{
    /// <summary>
    /// Checks that the Exchange organisation can be backed up by mailbox export: at least one
    /// Exchange server, each of a supported version (2007 SP3 or 2010 SP1 and up).
    /// </summary>
    public static class CheckPrerequisites
    {
        public static bool Check(RemoteExec exec, TextWriter outLog)
        {
            Mailbox.WriteLog("Calling CheckPrerequisites.Check()...", LOGTYPE.MESSAGE);
            try
            {
                var servers = ExchangeServer.GetServers(exec);
                if (servers.Count == 0)
                {
                    outLog.WriteLine("No Exchange server found.");
                    return false;
                }

                bool ok = true;
                foreach (ExchangeServer server in servers)
                {
                    string error = server.IsSupported();
                    outLog.WriteLine("Exchange server {0}: {1}", server.Name, error ?? "supported");
                    Mailbox.WriteLog("Exchange server " + server.Name + " : " + (error ?? "supported"), LOGTYPE.MESSAGE);
                    if (error != null)
                        ok = false;
                }
                return ok;
            }
            catch (Exception e)
            {
                outLog.WriteLine("Unable to check the Exchange servers: {0}", e.Message);
                Mailbox.WriteLog("Error in CheckPrerequisites.Check(). Err : " + e.Message, LOGTYPE.MESSAGE);
                return false;
            }
        }
    }
}

/*
 * Wraps PowerShell result objects from Exchange management commands in typed classes.
 * ExchangeServer.GetServers runs Get-ExchangeServer through a RemoteExec and wraps each result.
 * GetVersion then runs a second command for one server, and ServerVersion reads the version from
 * that command's result. IsSupported checks that version and returns either an error message or
 * null. SharedFolder and MailboxRequest read their named properties from the wrapped object on
 * every access.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;

namespace lanriVik {
    /// <summary>
    /// Copies four integer version parts out of a PowerShell object once, at construction.
    /// </summary>
    public class ServerVersion {
        public readonly int Major;
        public readonly int Minor;
        public readonly int Revision;
        public readonly int Build;
        public ServerVersion(PSObject ob) {
            // Each member value is unboxed to int, so a value of any other type throws here.
            Major = (int)ob.Members["Major"].Value;
            Minor = (int)ob.Members["Minor"].Value;
            Revision = (int)ob.Members["Revision"].Value;
            Build = (int)ob.Members["Build"].Value;
        }

        public bool IsExch2010 {
            get {
                return Major == 14;
            }
        }
        public bool IsExch2010SP1OrUp {
            get {
                return Major == 14 && Minor >= 1;
            }
        }

        public bool IsExch2007 {
            get {
                return Major == 8;
            }
        }
        public bool IsExch2007SP3OrUp {
            get {
                // Example: 8.3.83 passes, but 8.3.82 fails, because Minor and Build are both
                // checked.
                return Major == 8 && Minor >= 3 && Build >= 83;
            }
        }
        public override string ToString() {
            return Major.ToString() + "." + Minor.ToString() + "." + Build.ToString();
        }

    }

    /// <summary>
    /// Represent an Exchange Server.
    /// See commands Get-ExchangeServer and Get-ExchangeServer(serverName).AdminDisplayVersion
    /// </summary>
    public class ExchangeServer {
        private const string GetExchangeserver = @"Get-ExchangeServer";
        /// <summary>
        /// serverNameTag is a placeholder that GetVersion replaces with the server name.
        /// </summary>
        private const string GetExchangeServerVersion = @"(Get-ExchangeServer serverNameTag).AdminDisplayVersion";

        private RemoteExec m_Exec;
        private PSObject m_ob;
        /// <summary>
        /// Get the list of Exchange server in the current Active Directory 
        /// </summary>
        public static List<ExchangeServer> GetServers(RemoteExec exec) {
            // Each result object becomes one ExchangeServer that shares this RemoteExec, and an
            // empty result gives an empty list.
            var invokeres = exec.ExecExchangeCommand(GetExchangeserver);
            var servers = new List<ExchangeServer>();
            foreach (var o in invokeres) {
                servers.Add(new ExchangeServer(exec, o));
            }
            return servers;
        }
        /// <summary>
        /// Keeps the RemoteExec so that GetVersion can run further commands for this server.
        /// </summary>
        public ExchangeServer(RemoteExec exec, PSObject ob) {
            m_Exec = exec;
            m_ob = ob;
        }
        public string Name {
            get {
                return (string)m_ob.Members["Name"].Value;
            }
        }
        /// <summary>
        /// Returns null if OK. If not OK, the string is the error message
        /// </summary>
        public string IsSupported() {
            // Runs a remote command on every call. A version that matches neither major number
            // returns null and so counts as supported.
            var ver = GetVersion();
            if (ver.IsExch2007) {
                if (!ver.IsExch2007SP3OrUp) {
                    return string.Format( @"This Exchange 2007 version is unsupported. Supported version start with SP3 or up. Current Exchange version is:" + ver.ToString());
                }
            }
            if (ver.IsExch2010) {
                if (!ver.IsExch2010SP1OrUp) {
                    return string.Format(@"This Exchange 2010 version is unsupported. Supported version start with SP1 or up. Current Exchange version is:" + ver.ToString());
                }
            }
            return null;
        }
        public ServerVersion GetVersion() {
            // Example: a server named EX01 gives the command (Get-ExchangeServer
            // EX01).AdminDisplayVersion.
            string cmd = GetExchangeServerVersion.Replace("serverNameTag", Name);
            var ver = m_Exec.ExecExchangeCommand(cmd);
            // Zero results, or more than one, count as a failure instead of one being picked.
            if (ver.Count != 1) {
                throw new Exception(@"Unable to get the server version.");
            }
            return new ServerVersion(ver[0]);
        }
    }

    public class SharedFolder {
        private PSObject m_Result;
        public SharedFolder(PSObject cmdResult) {
            m_Result = cmdResult;
        }
        public string Name {
            get {
                // Using as string returns null, rather than throwing, when the value is not a
                // string.
                return m_Result.Members["Name"].Value as string;
            }
        }
        public string Path {
            get {
                return m_Result.Members["Path"].Value as string;
            }
        }
    }
    public class MailboxRequest {
        private PSObject m_Result;
        public MailboxRequest(PSObject cmdResult) {
            m_Result = cmdResult;
        }
        public string Status {
            get {
                return m_Result.Members["Status"].Value as string;
            }
        }
        public string Mailbox {
            get {
                return m_Result.Members["Mailbox"].Value as string;
            }
        }
        public Guid RequestGuid {
            get {
                // A null value throws rather than returning Guid.Empty.
                if (m_Result.Members["RequestGuid"].Value != null) {
                    return (Guid)m_Result.Members["RequestGuid"].Value;
                }
                throw new Exception(@"Invalid Property: RequestGuid");
            }
        }
    }

}

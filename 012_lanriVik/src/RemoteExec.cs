using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.IO;
using System.Security;
using System.Diagnostics;
using System.Text;
using System.Threading;
using rbRunPSScript;

namespace lanriVik
{


    /// <summary>
    /// The main class for managing/controlling the remote PowerShell process.
    /// This class provides methods for interacting with the remote Exchange and PowerShell sessions.
    /// </summary>
    public class RemoteExec
    {
        //Datetime format
        public const string DateTimeFormat = "MM/dd/yyyy hh:mm:ss tt";

        //The maximum number of times to check for ps invocation state, AKA timeout length: 600 = 10 mins
        private const uint PipelineCount = 600;

        //Time to wait during timeout checks: 1000 = 1 second
        private const int PipelineWaitStep = 1000;
        
        //http://msexchangeteam.com/cfs-filesystemfile.ashx/__key/telligent-evolution-components-attachments/01-225-08-00-00-05-46-17/Customizing-Powershell-Sessions-for-Exchange_5F00_v1.1.docx
        private const string EXCHANGE_SHELL_URI = "http://schemas.microsoft.com/powershell/Microsoft.Exchange";
        private const string POWERSHELL_SHELL_URI = "http://Schemas.Microsoft.com/PowerShell/Microsoft.PowerShell";
        private const string POWERSHELL_APPNAME = "/wsman";
        private const int POWERSHELL_DEFAULT_PORT = 5985;
        private const string SERVER_URI_TEMPLATE = "http://{0}/powershell?serializationLevel=Full";

        //The length of time in ms before the powershell invocation will timeout: 3600000 = 1 hour, 36000000 = 10 hours, 43200000 = 12 hours
        private const int OperationTimeout = 43200000;
        private const int IdleTimeout = 43200000;
        private const int OpenTimeout = 43200000;
        private const int CancelTimeout = 43200000;

        #region PowerShell Strings
        //http://technet.microsoft.com/en-us/library/dd335108(v=exchg.80).aspx
        //Get-ExchangeServer
        private const string GetExchangeserver = @"Get-ExchangeServer";

        //http://technet.microsoft.com/en-us/library/aa996654(v=exchg.80).aspx
        //Get-MailboxDatabase -Server <ServerIdentity>
        private const string GetMailboxDatabase = @"Get-MailboxDatabase -Server {0}";

        //http://technet.microsoft.com/en-us/library/aa997234(v=exchg.80).aspx
        private const string GetMailbox = @"Get-Mailbox -Server {0}";

        //http://technet.microsoft.com/en-us/library/dd351130(v=exchg.80).aspx
        //New-MailboxExportRequest -Mailbox <MailboxIdParameter> -FilePath <String>
        private const string FullBackupMailbox = @"New-MailboxExportRequest -Mailbox {0} -FilePath {1}";
        private const string FullBackupMailboxWithFilter = @"New-MailboxExportRequest -Mailbox {0} -ExcludeFolders {1} -IncludeFolders {2} -FilePath {3}";
        private const string FullBackupMailboxWithExcludeFilter = @"New-MailboxExportRequest -Mailbox {0} -ExcludeFolders {1} -FilePath {2}";
        private const string FullBackupMailboxWithIncludeFilter = @"New-MailboxExportRequest -Mailbox {0} -IncludeFolders {1} -FilePath {2}";
        //Get-MailboxExportRequest
        private const string GetBackupState = @"Get-MailboxExportRequest";

        //http://technet.microsoft.com/en-us/library/aa998810(v=exchg.80).aspx
        private const string MailboxImportRequest = @"New-MailboxImportRequest -Mailbox {0} -FilePath {1}";

        //http://technet.microsoft.com/en-us/library/dd297955(v=exchg.80).aspx
        //Get-MailboxImportRequest
        private const string GetImportState = @"Get-MailboxImportRequest";

        //Get-ChildItem
        private const string DirBackupFolder = @"Get-ChildItem {0}";

        //http://technet.microsoft.com/en-us/library/aa996899(v=exchg.80).aspx
        private const string RmoveExportRequest = @"Remove-MailboxExportRequest -Identity {0} -Confirm:$false";
        private const string RmoveImportRequest = @"Remove-MailboxImportRequest -Identity {0} -Confirm:$false";
        
        //http://technet.microsoft.com/en-us/library/bb766170(v=exchg.80).aspx
        private const string GetMailboxFolders = @"Get-MailboxFolderStatistics {0}";
        #endregion

        /// <summary>
        /// Runspace for running Exchange commands.
        /// </summary>
        private Runspace m_ExchangeRunSpace;
        /// <summary>
        /// PowerShell object for executing commands (the actual process).
        /// </summary>
        private PowerShell m_ExchangePS;
        /// <summary>
        /// Runspace for running PowerShell commands.
        /// </summary>
        private Runspace m_PowershellRunSpace;
        /// <summary>
        /// PowerShell object for executing commands (the actual process).
        /// </summary>
        private PowerShell m_PowershellPS;

        /// <summary>
        /// User that these commands are being executed under
        /// </summary>
        public readonly string UserName;

        /// <summary>
        /// Configures the Exchange and PowerShell objects for the used commands.
        /// Calls on GetExchangeRunspace and GetPowershellRunspace.
        /// Logs into the Exchange Server.
        /// </summary>
        /// <param name="serverName">Name of PowerShell server from which modules will be called.</param>
        /// <param name="userName">User under whose credentials the commands will be executed.</param>
        /// <param name="password">Password for user under whose credentials the commands will be executed.</param>
        public RemoteExec(string serverName, string userName, string password)
        {
            Mailbox.WriteLog("Calling RemoteExec()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("userName : " + userName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("password : ********", LOGTYPE.MESSAGE);

            if (!serverName.Contains("."))
            {
                string[] domains = userName.Trim().Split('\\');
                // Any user name without exactly one backslash is rejected here, before any session
                // is created. This check only runs when serverName has no dot.
                if (domains.Length != 2)
                    throw new Exception("Bad username format. Use domain\\username where domain is the completed dns name of the domain.");                                                                        

                serverName = serverName + "." + domains[0];
                Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            }

            // Exchange PowerShell
            m_ExchangeRunSpace = GetExchangeRunspace(serverName, userName, password);
            m_ExchangePS = PowerShell.Create();
            m_ExchangePS.Runspace = m_ExchangeRunSpace;
            m_ExchangeRunSpace.Open();

            // PowerShell
            m_PowershellRunSpace = GetPowershellRunspace(serverName, userName, password);
            m_PowershellPS = PowerShell.Create();
            m_PowershellPS.Runspace = m_PowershellRunSpace;
            m_PowershellRunSpace.Open();
            // UserName is set only after both runspaces opened, so a constructed instance always
            // holds two opened sessions.
            UserName = userName;
        }

        /// <summary>
        /// Creates a IT security share on the backup folder using the command documented in
        /// http://technet.microsoft.com/en-us/library/ee176915.aspx
        /// </summary>
        /// <param name="localPath">fullpath to the mailbox folder (ex:E:\Backup\BACKUP041213_1116\toto)</param>
        /// <param name="shareName">fullpath to the mailbox folder (ex:BACKUP041213_1116\toto)</param>
        /// <returns>0 if everything went fine, != 0 Otherwise</returns>
        public int ShareFolder(string localPath, string shareName)
        {
            Mailbox.WriteLog("Calling ShareFolder()...", LOGTYPE.MESSAGE);
            // -1 is the "no answer" value. It is returned both when the command yields no result
            // and when an exception is caught.
            int ret = -1;

            try
            {
                // ReturnValue is the result of Win32_Share.Create, where 0 means the share was
                // created. The third argument, 0, asks for a disk drive share. ret stays -1 when
                // no object comes back or when anything throws, so callers can't tell a WMI
                // failure code from a local failure.
                string strCommand = "([WMICLASS]\"WIN32_Share\").Create(" + QuotePath(localPath) + "," + QuotePath(shareName) + ",0)";
                Collection<PSObject> results = ExecPWshellCommand(strCommand);
                // This is logged after the command runs, so when ExecPWshellCommand throws, the
                // command text is never written to the log.
                Mailbox.WriteLog("ShareFolderCommand : " + strCommand, LOGTYPE.MESSAGE);

                if (results.Count > 0)
                    ret = int.Parse(results[0].Members["ReturnValue"].Value.ToString());
                Mailbox.WriteLog("ret : " + ret.ToString(), LOGTYPE.MESSAGE);
                return ret;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in ShareFolder(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return ret;
            }
        }

        //http://technet.microsoft.com/en-us/library/ff182631(v=exchg.80).aspx
        /*
         * http://technet.microsoft.com/fr-fr/library/ff182631(v=exchg.150).aspx
         * Il n'est pas nécessaire d'utiliser le paramètre ConnectionUri quand vous vous connectez à un serveur local. Si vous souhaitez vous connecter à un ordinateur local, utilisez WSMAN pour le paramètre ConnectionUri.
         * Il est nécessaire d'utiliser le paramètre ConnectionUri pour spécifier l'URL de redirection quand l'autorisation Kerberos est utilisée pour une connexion à un ordinateur distant. Une autre méthode consiste à utiliser HTTP avec l'authentification de base lors de la connexion à un ordinateur distant.
         */

        /// <summary>
        /// Returns a PScredential created with the appropriate username and password.
        /// </summary>
        /// <param name="userName">Username of the account used to login.</param>
        /// <param name="password">Password of the account used to login.</param>
        /// <returns>New PSCredential.</returns>
        public static PSCredential CreateCredencials(string userName, string password)
        {
            Mailbox.WriteLog("Calling CreateCredencials()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("userName : " + userName.ToString(), LOGTYPE.MESSAGE);
            Mailbox.WriteLog("password : ********", LOGTYPE.MESSAGE);

            // An empty user name or password gives a null credential instead of an exception. The
            // runspace factories below then receive that null. A null userName throws earlier, at
            // the ToString in the log line.
            if (userName.Length <= 0 || password.Length <= 0)
                return null;

            SecureString secureString = new SecureString();

            // The password is copied one character at a time into the SecureString, because
            // PSCredential needs a SecureString and not a plain string.
            foreach (char c in password.ToCharArray())
                secureString.AppendChar(c);


            return new PSCredential(userName, secureString);
        }

        /// <summary>
        /// Creates a new Runspace (Powershell remote session) for executing remote commands.
        /// Requires a PSCredential object, which is generated from 
        /// the supplied username and password.
        /// The shell URI is set to "Microsoft.PowerShell" on the default WSMan port.
        /// CreateRunspace is called on the RunspaceFactory object to return a powershell session.
        /// </summary>
        /// <param name="serverName">The name of the machine containing the PowerShell instance.</param>
        /// <param name="cred">PSCredential containing username and password of a privileged account.</param>
        /// <returns>A remote PowerShell instance.</returns>
        public static Runspace GetPowershellRunspace(PSCredential cred, string serverName)
        {
            Mailbox.WriteLog("Calling GetPowershellRunspace()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);

            Uri connectionUri = new Uri(string.Format(SERVER_URI_TEMPLATE, serverName));
            // The plain PowerShell session uses HTTP (useSsl false) on port 5985 with the "/wsman"
            // application and the Microsoft.PowerShell shell URI. It does not use the Exchange
            // /powershell endpoint.
            var connInfo = new WSManConnectionInfo(false, serverName, POWERSHELL_DEFAULT_PORT, POWERSHELL_APPNAME, POWERSHELL_SHELL_URI, cred);
            // All four WSMan timeouts take OperationTimeout, 43200000 ms = 12 hours, so that long
            // export and import commands are not cut off by the session.
            connInfo.OpenTimeout = OperationTimeout;
            connInfo.OperationTimeout = OperationTimeout;
            connInfo.CancelTimeout = OperationTimeout;
            connInfo.IdleTimeout = OperationTimeout;
            return RunspaceFactory.CreateRunspace(connInfo);
        }
        /// <summary>
        /// Creates a Powershell Runspace using Kerberos or Basic authentication
        /// </summary>
        /// <param name="serverName">Name of PowerShell server from which modules will be called.</param>
        /// <param name="userName">User under whose credentials the commands will be executed.</param>
        /// <param name="password">Password for user under whose credentials the commands will be executed.</param>
        /// <returns></returns>
        public static Runspace GetPowershellRunspace(string serverName, string userName, string password)
        {
            Mailbox.WriteLog("Calling GetPowershellRunspace()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("userName : " + userName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("password : ********", LOGTYPE.MESSAGE);
            PSCredential cred = CreateCredencials(userName, password);

            return GetPowershellRunspace(cred, serverName);
        }

        /// <summary>
        /// Creates a new Runspace (Exchange remote session) for executing remote commands.
        /// Requires a PSCredential object, which is generated from 
        /// the supplied username and password.
        /// ConfigurationName is set to the shell name "Microsoft.Exchange": this is the shell name 
        /// configured on the Exchange Server.
        /// CreateRunspace is called on the RunspaceFactory object to return an Exchange session.
        /// </summary>
        /// <param name="serverName">The name of the machine containing the PowerShell instance.</param>
        /// <param name="cred">PSCredential containing username and password of a privileged account.</param>
        /// <returns>A remote PowerShell instance.</returns>
        public static Runspace GetExchangeRunspace(PSCredential cred, string serverName)
        {
            Mailbox.WriteLog("Calling GetExchangeRunspace()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);

            Uri connectionUri = new Uri(string.Format(SERVER_URI_TEMPLATE, serverName));
            // The Exchange session connects to the server's /powershell URL with
            // serializationLevel=Full, using the Microsoft.Exchange configuration, so that result
            // objects carry all their properties.
            var connInfo = new WSManConnectionInfo(connectionUri, EXCHANGE_SHELL_URI, cred);
            // The same 12-hour value (43200000 ms) is used for every timeout, just as for the
            // plain PowerShell session.
            connInfo.OpenTimeout = OperationTimeout;
            connInfo.OperationTimeout = OperationTimeout;
            connInfo.CancelTimeout = OperationTimeout;
            connInfo.IdleTimeout = OperationTimeout;
            return RunspaceFactory.CreateRunspace(connInfo);
        }

        /// <summary>
        /// Creates an Exchange Runspace using Kerberos or Basic authentication
        /// </summary>
        /// <param name="serverName">Name of Exchange server from which modules will be called.</param>
        /// <param name="userName">User under whose credentials the commands will be executed.</param>
        /// <param name="password">Password for user under whose credentials the commands will be executed.</param>
        /// <returns></returns>
        public static Runspace GetExchangeRunspace(string serverName, string userName, string password)
        {
            Mailbox.WriteLog("Calling GetExchangeRunspace()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("userName : " + userName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("password : ********", LOGTYPE.MESSAGE);
            PSCredential cred = CreateCredencials(userName, password);

            return GetExchangeRunspace(cred, serverName);
        }

        /// <summary>
        /// Check that all the prerequisites about the Exchange Server are today.
        /// </summary>
        /// <param name="outLog">outpout stream</param>
        /// <returns>Return true if success</returns>
        public bool CheckEchangePrerequisites(TextWriter outLog)
        {
            Mailbox.WriteLog("Calling CheckEchangePrerequisites()...", LOGTYPE.MESSAGE);
            return CheckPrerequisites.Check(this, outLog);
        }

        #region Exec backup command

        //http://technet.microsoft.com/en-us/library/ee832787(v=exchg.80).aspx
        /// <summary>
        /// Get the content of the server's sharing folder.
        /// </summary>
        /// <param name="folder">Folder path_[format : \\server\directory]_ </param>
        /// <returns>List of the files in the folder</returns>
        public IList<BackupFile> GetDirBackupFolder(string folder)
        {
            Mailbox.WriteLog("Calling GetDirBackupFolder()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("folder : " + folder, LOGTYPE.MESSAGE);
            // The folder is single-quoted so that UNC paths with spaces reach Get-ChildItem as one
            // argument.
            return ExecPWshellCommand(string.Format(DirBackupFolder, QuotePath(folder)), "Name");
        }

        /// <summary>
        /// Get all the Exchange server.
        /// </summary>
        /// <returns>A list of all Exchange server name.</returns>
        public IList<string> GetExchangeServers()
        {
            Mailbox.WriteLog("Calling GetExchangeServers()...", LOGTYPE.MESSAGE);
            return ExecExchangeCommand(GetExchangeserver, "Name");
        }
        /// <summary>
        /// Get all the database that a server manage.
        /// </summary>
        /// <param name="serverName">Server's name</param>
        /// <returns>A list of all databse's name.</returns>
        public IList<string> GetMailboxDatabases(string serverName)
        {
            Mailbox.WriteLog("Calling GetMailboxDatabases()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            // The server name is quoted as one literal before it is put into "-Server {0}".
            return ExecExchangeCommand(string.Format(GetMailboxDatabase, QuoteArgument(serverName)), "Name");
        }

        /// <summary>
        /// Create backup request 
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateFullBackupRequest(string MailboxName, string StorePath, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateFullBackupRequest()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            // On any failure the list is returned instead of an exception, so an empty result can
            // mean that no request was created or that the command failed.
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                // ExectedCommand is assigned before the command runs, so the caller gets the
                // command text even when execution fails and an empty list is returned.
                ExectedCommand = string.Format(FullBackupMailbox, QuoteArgument(MailboxName), QuotePath(StorePath));
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateFullBackupRequest(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        /// <summary>
        /// Create backup request with exclude filter
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="ExcludeFolders">Excludes folders from the mailbox based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateFullBackupRequestWithExcludeFilter(string MailboxName, string ExcludeFolders, string StorePath, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateFullBackupRequestWithExcludeFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                // The exclude list goes to -ExcludeFolders and the mailbox name is quoted
                // separately. The result has the form -Mailbox 'x' -ExcludeFolders 'a','b'
                // -FilePath 'p'.
                ExectedCommand = string.Format(FullBackupMailboxWithExcludeFilter, QuoteArgument(MailboxName), QuoteFolderList(ExcludeFolders), QuotePath(StorePath));
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateFullBackupRequestWithExcludeFilter(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        /// <summary>
        /// Create backup request with includ filter
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="IncludeFolders">Includes specified folders in the backup based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateFullBackupRequestWithIncludeFilter(string MailboxName, string IncludeFolders, string StorePath, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateFullBackupRequestWithIncludeFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                ExectedCommand = string.Format(FullBackupMailboxWithIncludeFilter, QuoteArgument(MailboxName), QuoteFolderList(IncludeFolders), QuotePath(StorePath));
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateFullBackupRequestWithIncludeFilter(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }
        /// <summary>
        /// Create backup request with filter
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="ExcludeFolders">Excludes folders from the mailbox based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <param name="IncludeFolders">Includes specified folders in the restore based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateFullBackupRequestWithFilter(string MailboxName, string ExcludeFolders, string IncludeFolders, string StorePath, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateFullBackupRequestWithFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                // The argument order must match the template: mailbox, exclude list, include list,
                // then path.
                ExectedCommand = string.Format(FullBackupMailboxWithFilter, QuoteArgument(MailboxName), QuoteFolderList(ExcludeFolders), QuoteFolderList(IncludeFolders), QuotePath(StorePath));
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateFullBackupRequestWithFilter(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        //aa998356
        /// <summary>
        /// Incremental Create backup request with filter
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="from">Start filter from</param>
        /// <param name="to">End filter to</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="IncludeFolders">Includes specified folders in the restore based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateIncrementalBackupRequestIncludeWithFilter(string MailboxName, string IncludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateIncrementalBackupRequestIncludeWithFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                // The date bounds are strict (-gt and -lt), so mail received exactly at from or at
                // to is not exported. The dates are written with DateTimeFormat.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + QuoteArgument(MailboxName) + " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\")} -IncludeFolders " + QuoteFolderList(IncludeFolders) + " -FilePath " + QuotePath(StorePath);
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateIncrementalBackupRequestIncludeWithFilter(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        // aa998356
        /// <summary>
        /// Incremental Backup backup request 
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="from">- Start filter from</param>
        /// <param name="to">- End filter to</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="ExcludeFolders">Excludes folders from the mailbox based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateIncrementalBackupRequestWithExcludeFilter(string MailboxName, string ExcludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateIncrementalBackupRequestWithExcludeFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();
            try
            {
                // Same as the include variant, except that -ExcludeFolders takes the folder list.
                // The date bounds are still exclusive.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + QuoteArgument(MailboxName) + " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\")} -ExcludeFolders " + QuoteFolderList(ExcludeFolders) + " -FilePath " + QuotePath(StorePath);
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateIncrementalBackupRequestWithExcludeFilter(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        // aa998356
        /// <summary>
        /// Incremental Backup backup request  
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="from">- Start filter from</param>
        /// <param name="to">- End filter to</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <param name="IncludeFolders">Includes specified folders in the restore based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <param name="ExcludeFolders">Excludes folders from the mailbox based on a list of names that you specify. If the folder name contains spaces, enclose the name in quotation marks ("). In folder traversal operations, the equivalent of the AggregateOperationOptions::DeepTraversal Flag enumeration is always used for traversing subfolders.</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateIncrementalBackupRequestWithFilter(string MailboxName, string ExcludeFolders, string IncludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateIncrementalBackupRequestWithFilter()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);

            List<MailboxRequest> Requests = new List<MailboxRequest>();
            try
            {
                // Both folder lists are passed. The strings from QuoteFolderList are already
                // quoted, so they are inserted as they are.
                string backupCommand = "New-MailboxExportRequest -Mailbox " + QuoteArgument(MailboxName) + " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\")} -ExcludeFolders " + QuoteFolderList(ExcludeFolders) + " -IncludeFolders " + QuoteFolderList(IncludeFolders) + " -FilePath " + QuotePath(StorePath);
                ExectedCommand = backupCommand;
                Mailbox.WriteLog("IncrementalBackupMailbox : " + backupCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(backupCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));

                return Requests;
            }
            catch (Exception ex)
            {
                Mailbox.WriteLog("Error in CreateIncrementalBackupRequestWithFilter(). Err : " + ex.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        /// <summary>
        //aa998356
        /// Incremental Create backup request 
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">where to store the backup</param>
        /// <param name="from">- Start filter from</param>
        /// <param name="to">- End filter to</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateIncrementalBackupRequest(string MailboxName, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateIncrementalBackupRequest()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                // Only the date filter limits this export. No folder filter is added.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + QuoteArgument(MailboxName) + " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, System.Globalization.CultureInfo.InvariantCulture) + "\")} -FilePath " + QuotePath(StorePath);
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateIncrementalBackupRequest(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }

        //http://technet.microsoft.com/en-us/library/aa998659(v=exchg.80).aspx
        /// <summary>
        /// Create import backup request
        /// </summary>
        /// <param name="MailboxName">name of the Mailbox</param>
        /// <param name="StorePath">PST backup file location</param>
        /// <param name="ExectedCommand">return the commands executed</param>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> CreateImportBackupRequest(string MailboxName, string StorePath, ref string ExectedCommand)
        {
            Mailbox.WriteLog("Calling CreateImportBackupRequest()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("MailboxName : " + MailboxName, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("StorePath : " + StorePath, LOGTYPE.MESSAGE);
            List<MailboxRequest> Requests = new List<MailboxRequest>();

            try
            {
                Debug.WriteLine(StorePath);
                // Double quotes are removed before FileInfo is built, because a quoted path is not
                // a valid file name for FileInfo.
                StorePath = StorePath.Replace("\"", "");
                Debug.WriteLine(StorePath);
                // FullName resolves a relative path against the current directory of this local
                // process, not against the remote server. The path is then sent as a quoted
                // literal.
                FileInfo fi = new FileInfo(StorePath);
                ExectedCommand = @"New-MailboxImportRequest -Mailbox " + QuoteArgument(MailboxName) + " -FilePath " + QuoteArgument(fi.FullName);
                Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, LOGTYPE.MESSAGE);
                Collection<PSObject> results = ExecExchangeCommand(ExectedCommand);
                foreach (PSObject psObject in results)
                    Requests.Add(new MailboxRequest(psObject));


                return Requests;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in CreateImportBackupRequest(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return Requests;
            }
        }


        /// <summary>
        /// Produce a list of backup request with status between InProgress
        /// </summary>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> GetAllBackupRequest()
        {
            Mailbox.WriteLog("Calling GetAllBackupRequest()...", LOGTYPE.MESSAGE);
            // This method has no try/catch, so command errors reach the caller, unlike in the
            // restore listing.
            Collection<PSObject> results = ExecExchangeCommand(string.Format(GetBackupState));
            List<MailboxRequest> list = new List<MailboxRequest>();
            foreach (PSObject psObject in results)
            {
                list.Add(new MailboxRequest(psObject));
                Mailbox.WriteLog("result : " + psObject.ToString(), LOGTYPE.MESSAGE);
            }
            return list;
        }

        /// <summary>
        /// Produce a list of mail folders 
        /// </summary>
        /// <returns>A IList of MailboxFolder</returns>
        public IList<MailboxFolder> GetMailBoxFolders(string mailbox)
        {
            Mailbox.WriteLog("Calling GetMailBoxFolders()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("mailbox : " + mailbox , LOGTYPE.MESSAGE);
            List<MailboxFolder> list = new List<MailboxFolder>();
            try
            {
                // The mailbox identity is quoted so that names with spaces or apostrophes reach
                // Get-MailboxFolderStatistics as one argument.
                Collection<PSObject> results = ExecExchangeCommand(string.Format(GetMailboxFolders, QuoteArgument(mailbox)));
                foreach (PSObject psObject in results)
                {
                    list.Add(new MailboxFolder(psObject));
                    Mailbox.WriteLog("result : " + psObject.ToString(), LOGTYPE.MESSAGE);
                }
                return list;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in GetMailBoxFolders(). Err : "+e.Message.ToString(), LOGTYPE.MESSAGE);
                return list;
            }
        }
        /// <summary>
        /// Produce a list of restore request with status between InProgress
        /// </summary>
        /// <returns>A IList of MailboxRequest</returns>
        public IList<MailboxRequest> GetAllRestoreRequest()
        {
            Mailbox.WriteLog("Calling GetAllRestoreRequest()...", LOGTYPE.MESSAGE);
            List<MailboxRequest> list = new List<MailboxRequest>();
            try
            {
                // Errors are logged and the list built so far is returned. It may be empty.
                Collection<PSObject> results = ExecExchangeCommand(string.Format(GetImportState));
                foreach (PSObject psObject in results)
                {
                    list.Add(new MailboxRequest(psObject));
                    Mailbox.WriteLog("result : " + psObject.ToString(), LOGTYPE.MESSAGE);
                }
                return list;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in GetAllRestoreRequest(). Err : "+e.Message.ToString(), LOGTYPE.MESSAGE);
                return list;
            }
        }

        /// <summary>
        /// Execute the getting rid off the export request
        /// </summary>
        /// <param name="RequestGuid">Guid return from the Create request</param>
        public void RemoveAllBackupRequest(string RequestGuid)
        {
            Mailbox.WriteLog("Calling RemoveAllBackupRequest()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("RequestGuid : " + RequestGuid, LOGTYPE.MESSAGE);
            try
            {
                // -Confirm:$false in the template stops the remote, non-interactive session from
                // waiting for a confirmation prompt. Failures are only logged, and nothing tells
                // the caller.
                ExecExchangeCommand(string.Format(RmoveExportRequest, QuoteArgument(RequestGuid)));
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in RemoveAllBackupRequest(). Err : "+e.Message.ToString(), LOGTYPE.MESSAGE);
            }
        }

        /// <summary>
        /// Execute the getting rid off the import request
        /// </summary>
        /// <param name="RequestGuid">Guid return from the Create request</param>
        public void RemoveAllImportRequest(string RequestGuid)
        {
            Mailbox.WriteLog("Calling RemoveAllImportRequest()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("RequestGuid : " + RequestGuid, LOGTYPE.MESSAGE);
            try
            {
                // Same as the export removal: no confirmation prompt, and errors are logged only.
                ExecExchangeCommand(string.Format(RmoveImportRequest, QuoteArgument(RequestGuid)));
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in RemoveAllImportRequest(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
            }
        }

        #endregion Exec backup command

        /// <summary>
        /// Lists the mailboxes on serverName and rewrites PSMailboxes.ini, next to the executable,
        /// with their names.
        /// </summary>
        public IList<Mailbox> GetMailboxes(string serverName)
        {
            Mailbox.WriteLog("Calling GetMailboxes()...",LOGTYPE.MESSAGE);
            Mailbox.WriteLog("serverName : " + serverName, LOGTYPE.MESSAGE);
            List<Mailbox> list = new List<Mailbox>();

            string strIniPath = AppDomain.CurrentDomain.BaseDirectory;
            Mailbox.WriteLog("strIniPath : " + strIniPath, LOGTYPE.MESSAGE);
            // The file is deleted first so that it lists only this call's mailboxes and nothing
            // from an earlier server.
            if (File.Exists(strIniPath + "\\PSMailboxes.ini"))
            {
                File.Delete(strIniPath + "\\PSMailboxes.ini");
            }
            INIFile iniFile = new INIFile(strIniPath + "\\PSMailboxes.ini");

            try
            {
                // If the command throws partway through, the ini file keeps only the sections
                // written so far.
                Collection<PSObject> results = ExecExchangeCommand(string.Format(GetMailbox, QuoteArgument(serverName)));
                foreach (PSObject psObject in results)
                {
                    list.Add(new Mailbox(psObject));
                    // The discovery mailbox is left out of the ini file, but it is still added to
                    // the returned list.
                    if (psObject.ToString() != "Discovery Search Mailbox")
                    {
                        iniFile.WriteSection("Mailboxes", psObject.ToString());
                    }

                    Mailbox.WriteLog("result : " + psObject, LOGTYPE.MESSAGE);
                }
                return list;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in GetMailboxes(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return list;
            }
        }

        /// <summary>
        /// Returns the value as a PowerShell single-quoted string literal.
        /// </summary>
        private static string QuoteArgument(string value)
        {
            // A null value becomes the empty literal ''. It is never left as a missing argument.
            if (value == null)
                value = string.Empty;
            // One surrounding pair of double quotes is removed. Callers may pass names already
            // wrapped for the console, such as "John Doe", and these must not end up with literal
            // quotes inside the single-quoted literal.
            if (value.Length >= 2 && value[0] == '"' && value[value.Length - 1] == '"')
                value = value.Substring(1, value.Length - 2);
            StringBuilder sb = new StringBuilder("'");
            foreach (char c in value)
            {
                // In a PowerShell single-quoted string the ASCII apostrophe and the typographic
                // single quotes U+2018 to U+201B all end the literal. Doubling each one keeps it
                // as text. For example, O'Brien becomes 'O''Brien'.
                if (c == '\'' || c == '\u2018' || c == '\u2019' || c == '\u201A' || c == '\u201B')
                    sb.Append(c);
                sb.Append(c);
            }
            sb.Append('\'');
            return sb.ToString();
        }

        /// <summary>
        /// Returns a file system path as a PowerShell single-quoted string literal.
        /// </summary>
        private static string QuotePath(string path)
        {
            // Every double quote is removed from the path, not only the outer pair. The path is
            // then single-quoted, so "E:\My Backup\a.pst" becomes 'E:\My Backup\a.pst'.
            return QuoteArgument(path == null ? null : path.Replace("\"", ""));
        }

        /// <summary>
        /// Returns a comma separated list of folder names (names may be enclosed in quotation marks)
        /// as a PowerShell list of single-quoted string literals.
        /// </summary>
        private static string QuoteFolderList(string folders)
        {
            List<string> names = new List<string>();
            StringBuilder current = new StringBuilder();
            bool inQuotes = false;
            // Commas inside double quotes belong to the name, and the quotes themselves are
            // dropped. For example, Inbox,"Sent Items, Old" gives 'Inbox','Sent Items, Old'.
            foreach (char c in folders ?? string.Empty)
            {
                if (c == '"')
                    inQuotes = !inQuotes;
                else if (c == ',' && !inQuotes)
                {
                    // Each name is trimmed, so spaces after commas are not part of the folder
                    // name.
                    names.Add(QuoteArgument(current.ToString().Trim()));
                    current.Length = 0;
                }
                else
                    current.Append(c);
            }
            // The last name is always added. An empty or null list therefore yields a single ''
            // entry, and a trailing comma adds an extra '' entry.
            names.Add(QuoteArgument(current.ToString().Trim()));
            return string.Join(",", names.ToArray());
        }

        #region Exec Command
        /// <summary>
        /// Used to excute command on remote exchange server
        /// </summary>
        /// <param name="command">Ze command</param>
        /// <param name="selectColumn">The result column to select</param>
        /// <returns>A list of select column</returns>
        public IList<string> ExecExchangeCommand(string command, string selectColumn)
        {
            Mailbox.WriteLog("Calling ExecExchangeCommand()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("selectColumn : " + selectColumn, LOGTYPE.MESSAGE);
            List<string> results = new List<string>();

            try
            {
                // Errors from the command are caught and logged here, and the partial list is
                // returned.
                Collection<PSObject> psPObject = ExecExchangeCommand(command);
                foreach (PSObject pso in psPObject)
                    results.Add(pso.Members[selectColumn].Value as string);

                return results;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in ExecExchangeCommand(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return results;
            }
        }

        /// <summary>
        /// Blocks until the given pipeline is no longer Running, polling once per PipelineWaitStep
        /// (1 second).
        /// </summary>
        public void WaitForPs(PowerShell ps)
        {
            Mailbox.WriteLog("Calling WaitForPs()...", LOGTYPE.MESSAGE);
            try
            {
                //Check every second to see the invocation state. When it is completed, return
                uint count = PipelineCount;
                // The counter only triggers the log line after PipelineCount checks (600, about 10
                // minutes). It does not end the loop, so the wait lasts as long as the pipeline
                // runs.
                while (ps.InvocationStateInfo.State == PSInvocationState.Running)
                {
                    Thread.Sleep(PipelineWaitStep);

                    //Handles timeout case
                    if (count-- == 0)
                    {
                        Mailbox.WriteLog("ExecExchange time out.", LOGTYPE.MESSAGE);
                    }
                }
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in WaitForPs(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
            }
        }

        //New version of ExecExchangeCommand
        public Collection<PSObject> ExecExchangeCommand_New(string command)
        {
            Mailbox.WriteLog("Calling ExecExchangeCommand_New()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            Debug.WriteLine(command);

            try
            {
                //This will wait until the current command evaluation has finished and we're ready to get Exchange commands going again.
                //In essence, this is wrapping the current thread until the pipeline is finished.
                WaitForPs(m_ExchangePS);

                //We're free!
                m_ExchangePS.Commands.Clear();
                // The same clearing applies here, after WaitForPs makes sure the shared pipeline
                // is idle.
                m_ExchangePS.AddScript(command);

                Collection<PSObject> results = m_ExchangePS.Invoke();
                // Errors are read and the stream is cleared, but this variant returns the results
                // anyway. Its catch blocks return null instead of throwing.
                Collection<ErrorRecord> errorRecords = m_ExchangePS.Streams.Error.ReadAll();
                if (errorRecords != null && errorRecords.Count > 0)
                {
                    ExchangePSException psError = new ExchangePSException(m_ExchangePS.Streams.Error);
                    m_ExchangePS.Streams.Error.Clear();
                }
                return results;
            }
            catch (InvalidPowerShellStateException ex)
            {
                Debug.WriteLine(string.Format("ExecExchangeCommand: {0}", ex.CurrentState));
                Mailbox.WriteLog("Error in ExecExchangeCommand().. Err : " + ex.CurrentState.ToString(), LOGTYPE.MESSAGE);
                return null;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
                Mailbox.WriteLog("Error in ExecExchangeCommand()... Err : "+ex.Message.ToString(), LOGTYPE.MESSAGE);
                return null;
            }
        }

        /// <summary>
        /// Execute a command on the exchange server.
        /// Raise an exchange exception if there's error
        /// </summary>
        /// <param name="command">Command to execute on server</param>
        /// <returns>Collection of PSObject</returns>
        public Collection<PSObject> ExecExchangeCommand(string command)
        {
            Mailbox.WriteLog("Calling ExecExchangeCommand()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            try
            {
                // Commands must be cleared because the same PowerShell object is reused, and
                // AddScript would otherwise append to the previous command.
                m_ExchangePS.Commands.Clear();
                m_ExchangePS.AddScript(command);
                Collection<PSObject> results = m_ExchangePS.Invoke();

                // Any record in the error stream turns the call into an exception, even if some
                // results came back. The messages are joined with no separator, and the stream is
                // cleared so that the next command does not fail on these errors again.
                if (m_ExchangePS.Streams.Error.Count > 0)
                {
                    StringBuilder errMss = new StringBuilder();
                    foreach (ErrorRecord err in m_ExchangePS.Streams.Error)
                        errMss.Append(err.Exception.Message);
                    m_ExchangePS.Streams.Error.Clear();
                    throw new Exception(errMss.ToString());
                }

                return results;
            }
            catch (Exception)
            {
                // The exception is rethrown unchanged, so the stack trace is kept.
                throw;
            }
        }

        /// <summary>
        /// Execute a command on the exchange server.
        /// Raise an exchange exception if there's error
        /// </summary>
        /// <param name="command">Command to execute on server</param>
        /// <returns>Collection of PSObject</returns>
        public Collection<PSObject> ExecExchangeCommand_New1(string command)
        {
            Mailbox.WriteLog("Calling ExecExchangeCommand_New1()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            Debug.WriteLine(command);

            try
            {
                //This will wait until the current command evaluation has finished and we're ready to get Exchange commands going again.
                //In essence, this is wrapping the current thread until the pipeline is finished.
                WaitForPs(m_ExchangePS);

                //We're free!
                m_ExchangePS.Commands.Clear();
                m_ExchangePS.AddScript(command);

                // This variant throws an ExchangePSException built from the error stream after
                // clearing that stream, so the next call starts with no errors.
                Collection<PSObject> results = m_ExchangePS.Invoke();
                Collection<ErrorRecord> errorRecords = m_ExchangePS.Streams.Error.ReadAll();
                if (errorRecords != null && errorRecords.Count > 0)
                {
                    ExchangePSException psError = new ExchangePSException(m_ExchangePS.Streams.Error);
                    m_ExchangePS.Streams.Error.Clear();
                    Mailbox.WriteLog("Error in ExecExchangeCommand(). Err : " + psError.Message.ToString(), LOGTYPE.MESSAGE);
                    throw psError;
                }
                return results;
            }
            catch (InvalidPowerShellStateException ex)
            {
                Debug.WriteLine(string.Format("ExecExchangeCommand: {0}", ex.CurrentState));
                Mailbox.WriteLog("Error in ExecExchangeCommand().. Err : "+ex.CurrentState.ToString(), LOGTYPE.MESSAGE);
                throw ex;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
                Mailbox.WriteLog("Error in ExecExchangeCommand()... Err : " + ex.Message.ToString(), LOGTYPE.MESSAGE);
                throw ex;
            }
        }
        #endregion Exec Command

        #region PowerShell command
        /// <summary>
        /// Used to excute command on remote PowerShell
        /// and produce a list of BackupFile from the resulting PSObjects.
        /// </summary>
        /// <param name="command">Ze command</param>
        /// <param name="selectColumn">The result column to select</param>
        /// <returns>A list of BackupFile</returns>
        private IList<BackupFile> ExecPWshellCommand(string command, string selectColumn)
        {
            Mailbox.WriteLog("Calling ExecPWshellCommand()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            Mailbox.WriteLog("selectColumn : " + selectColumn, LOGTYPE.MESSAGE);
            List<BackupFile> results = new List<BackupFile>();

            try
            {
                // Exceptions from the public overload are caught here, so GetDirBackupFolder gets
                // a partial or empty list instead of an error.
                Collection<PSObject> psPObject = ExecPWshellCommand(command);

                foreach (PSObject pso in psPObject)
                { 
                    // Each item becomes a BackupFile whatever selectColumn holds, because
                    // selectColumn is only logged.
                    results.Add(new BackupFile(pso));                    
                    Mailbox.WriteLog("result : " + pso , LOGTYPE.MESSAGE);
                }
                return results;
            }
            catch (Exception e)
            {
                Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + e.Message.ToString(), LOGTYPE.MESSAGE);
                return results;
            }
        }

        /// <summary>
        /// Execute a command on the PowerShell.
        /// Raise an exchange exception if there's error
        /// </summary>
        /// <param name="command">Command to execute on server</param>
        /// <returns>Collection of PSObject</returns>
        public Collection<PSObject> ExecPWshellCommand(string command)
        {
            Mailbox.WriteLog("Calling ExecPWshellCommand()...", LOGTYPE.MESSAGE);
            Mailbox.WriteLog("command : " + command, LOGTYPE.MESSAGE);
            Debug.WriteLine(command);

            try
            {
                //This will wait until the current command evaluation has finished and we're ready to get Exchange commands going again.
                //In essence, this is wrapping the current thread until the pipeline is finished.
                WaitForPs(m_PowershellPS);

                //We're free!
                m_PowershellPS.Commands.Clear();
                m_PowershellPS.AddScript(command);

                Collection<PSObject> results = m_PowershellPS.Invoke();



                // The error stream is cleared before the throw, so errors from this command do not
                // appear in the next one.
                if (m_PowershellPS.Streams.Error.Count > 0)
                {
                    ExchangePSException psError = new ExchangePSException(m_PowershellPS.Streams.Error);
                    m_PowershellPS.Streams.Error.Clear();
                    Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + psError.Message.ToString(), LOGTYPE.MESSAGE);
                    throw psError;
                }
                return results;
            }
            catch (InvalidPowerShellStateException ex)
            {
                Debug.WriteLine(string.Format("ExecPWshellCommand: {0}", ex.CurrentState));
                Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : "+ex.Message.ToString(), LOGTYPE.MESSAGE);
                throw ex;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex);
                Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : "+ex.Message.ToString(), LOGTYPE.MESSAGE);
                throw ex;
            }
        }
        #endregion PowerShell command
    }
}

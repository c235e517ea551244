/*
 * Wraps a remote Session object from the ExchangeBackup namespace, reached over .NET Remoting,
 * using the channel type, host and port read from ExchangeService.ini in the application folder.
 * CreateConn registers a matching client channel and gets a proxy. Open then logs the remote
 * session in and remembers the credentials. checkConn repeats both steps whenever the connection
 * or session is missing, and the backup, restore and node-listing calls go through it before
 * forwarding. Most failures are caught and kept as text that callers read through SessionError
 * instead of being thrown. Before a backup, initiateBackup loads database settings from the
 * registry into static fields and queries the backup catalog (Jet .mdb or SQL Server) to write the
 * newest dated entry per file into ExchIncremental.ini, with diagnostics appended by WriteLog to a
 * daily log file.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Contexts;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Ipc;
using System.Security.Principal;
using VssLibrary;
using ExchangeBackup;
using ADODB;
using Microsoft.Win32;

namespace RemoteExchClient
{
	/// <summary>
    /// Backend for Remote Exchange Client.
	/// </summary>
    public class ExchangeClient	
	{
        /// <summary>
        /// Registry subpath, relative to SOFTWARE, where LoadRegistry looks for DBType, DBUser,
        /// DBPass, DBServer, DBName and LogLevel; GetRegKeyValue tries it under both SOFTWARE and
        /// SOFTWARE\Wow6432Node.
        /// </summary>
        public static string RBS_CLIENT_SETTINGS = @"FennoVik, Inc.\QuadaVio\Settings";
        
        /// <summary>
        /// DBType
        /// </summary>
        public static string strDBType = "";
        /// <summary>
        /// sqlDBUser
        /// </summary>
        public static string sqlDBUser = "";
        /// <summary>
        /// sqlDBPass
        /// </summary>
        public static string sqlDBPass = "";
        /// <summary>
        /// sqlDBServer
        /// </summary>
        public static string sqlDBServer = "";
        /// <summary>
        /// sqlDBName
        /// </summary>
        public static string sqlDBName = "";
        /// <summary>
        /// strLogLevel
        /// </summary>
        public static string strLogLevel = "";
        /// <summary>
        /// Main Exchange Plugin
        /// </summary>
        private ExchangeBackup.Session exchSess;		
        /// <summary>
        /// TCP Channel
        /// </summary>
        private TcpChannel chan;					
        /// <summary>
        /// List of registered channels
        /// </summary>
        private IChannel[] regchan;
        /// <summary>
        /// Holds details of whether connection is opened or not.
        /// </summary>
        private Boolean _isConnected = false;
        /// <summary>
        /// Holds details of whether the exchange session is opened or not.
        /// </summary>
        private bool _isOpened = false;
        /// <summary>
        /// Is bFirst
        /// </summary>
        private bool bFirst;
		/// <summary>
		/// Win32 INI-file functions; IncrementalFromMDB uses the all-string
		/// WritePrivateProfileString to write one section per backed-up file, holding a Date key,
		/// into ExchIncremental.ini.
		/// </summary>
		[DllImport("kernel32", SetLastError = true)] 
		static extern int WritePrivateProfileString(string section,string key,string value, string fileName);
		[DllImport("kernel32", SetLastError=true)] 
		static extern int WritePrivateProfileString(string section,string key,int value, string fileName);
		[DllImport("kernel32", SetLastError=true)] 
		static extern int WritePrivateProfileString(string section,int key,string value, string fileName);
		[DllImport ("kernel32")]
		static extern int GetPrivateProfileString(string section,string key,string defaultValue,StringBuilder result, int size,string fileName);
		[DllImport ("kernel32")]
		static extern int GetPrivateProfileString(string section,int key,string defaultValue,[MarshalAs (UnmanagedType.LPArray)]byte[] result,int size,string fileName);
		[DllImport ("kernel32")]
		static extern int GetPrivateProfileString(int section,string key,string defaultValue,[MarshalAs (UnmanagedType.LPArray)]byte[] result,int size,string fileName);

        /// <summary>
        /// Last error text for callers; most methods store failures here instead of throwing, and
        /// SessionError exposes it.
        /// </summary>
        private string _remError = "";
        /// <summary>
        /// Credentials from the last successful Open, replayed by checkConn when it reconnects;
        /// until an Open succeeds they are empty strings, so a reconnect before that opens with
        /// empty values.
        /// </summary>
        private string strFQDN = "";
        private string strDomain = "";
        private string strUser = "";
        private string strPassword = "";

		public ExchangeClient()
		{
		}

        /// <summary>
        /// Creates Private Channel.
        /// </summary>
        public void createChannel()
        {
            // Register the channel with ChannelServices.
            ChannelServices.RegisterChannel(chan);
        }

        /// <summary>
        /// Closes Private Channel
        /// </summary>
        public void closeChannel()
        {
            ChannelServices.UnregisterChannel(chan);
        }

        /// <summary>
        /// Checks whether channel exists already or not.
        /// </summary>
        /// <param name="strName">Name of channel</param>
        /// <returns>Returns True if there's an existing channel else false</returns>
        public bool checkChannel(string strName)
        {
            int i;

            bool bRes = false;
            try
            {
                // Scans every registered channel instead of stopping at the first hit; any channel
                // with the given name makes the result true. The default names of TcpChannel,
                // HttpChannel and IpcChannel are "tcp", "http" and "ipc", which is what
                // RegisterPrivateChannel passes. On an exception the message is stored and false
                // is returned.
                regchan = ChannelServices.RegisteredChannels;
                for (i = 0; i < regchan.Length; i++)
                {
                    if (regchan[i].ChannelName == strName)
                    {
                        bRes = true;
                    }
                }
            }
            catch (Exception e)
            {
                _remError = "Error in creating channel " + e.Message;
            }
            return bRes;
        }

        /// <summary>
        /// Opens Private Channel
        /// </summary>
        public bool RegisterPrivateChannel()
        {
            bool bChannelSucces = false;

            try
            {
                BinaryClientFormatterSinkProvider clientProv = new BinaryClientFormatterSinkProvider();
                BinaryServerFormatterSinkProvider serverProv = new BinaryServerFormatterSinkProvider();
                IDictionary props = new Hashtable();

                // Both values come from ExchangeService.ini in the application base directory
                // through getConfigValue, defaulting to ipc and 9999.
                string strRbsCommChan = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel", "ipc");
		    	string strRBSPort = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port", "9999");
		    	// A non-numeric Port throws here, and the catch below turns that into a false
		    	// return with the message in _remError.
		    	int RBS_PORT = Convert.ToInt32(strRBSPort);

                switch (strRbsCommChan)
                {
                    case "tcp":
                        // When a channel with this name is already registered, for example on a
                        // second CreateConn triggered by checkConn, registration is skipped, since
                        // .NET Remoting throws when the same channel name is registered twice.
                        bChannelSucces = checkChannel("tcp");
                        if (bChannelSucces == true)
                            break;
                        // The parameterless TcpChannel is a client-only channel and does not
                        // listen on a port.
                        TcpChannel tcpchan = new TcpChannel();
                        ChannelServices.RegisterChannel(tcpchan);
                        break;
                    case "http":
                        bChannelSucces = checkChannel("http");
                        if (bChannelSucces == true)
                            break;
                        // Built with the configured port, so this HTTP channel also listens on
                        // that port on this machine.
                        HttpChannel HTTPchan = new HttpChannel(RBS_PORT);
                        ChannelServices.RegisterChannel(HTTPchan, false);
                        break;
                    case "ipc":
                        bChannelSucces = checkChannel("ipc");
                        if (bChannelSucces == true)
                            break;
                        // The IPC channel gets the port name "Client", as in the default branch;
                        // the binary formatter providers set binary serialization for messages in
                        // both directions.
                        props["portName"] = "Client";
                        props["authorizedGroup"] = "Everyone";
                        props["exclusiveAddressUse"] = "false";
                        IpcChannel ipcchan = new IpcChannel(props, clientProv, serverProv);
                        ChannelServices.RegisterChannel(ipcchan, false);
                        break;
                    // Any unrecognised Channel value falls back to IPC; unlike the "ipc" case,
                    // this branch does not set exclusiveAddressUse.
                    default:
                        // DEFAULT: Considers Ipc as DEFAULT
                        bChannelSucces = checkChannel("ipc");
                        if (!bChannelSucces)
                        {
                            props["portName"] = "Client";
                            props["authorizedGroup"] = "Everyone";
                            IpcChannel localipcchan = new IpcChannel(props, clientProv, serverProv);
                            ChannelServices.RegisterChannel(localipcchan, false);
                        }
                        break;
                }
            }
            catch (Exception e)
            {
                _remError = "Error in registering channel " + e.Message;
                return false;
            }
            // True both when a new channel was registered and when an existing one was found;
            // CreateConn ignores the result.
            return true;
        }

		/// <summary>
		/// Creates connection
		/// </summary>
        public Boolean CreateConn()
        {
            // Registers the client channel, builds the URL from the INI settings and asks Remoting
            // for a proxy to the remote Session. Activator.GetObject does not contact the server,
            // so _isConnected becomes true as soon as the proxy exists. An unreachable service
            // shows up only on the first real call, usually in Open.
            string strConn="";
            try
            {
                RegisterPrivateChannel();
                strConn = getConnection();
                exchSess = (ExchangeBackup.Session)Activator.GetObject(typeof(ExchangeBackup.Session), strConn);

                if (exchSess.Equals(null))
                {
                    _isConnected = false;
                    _remError = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager";
                }
                else
                {
                    _isConnected = true;
                }
            }
            catch (Exception e)
            {
                _isConnected = false;
                _remError = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager. " + e.Message;
            }
            return _isConnected;
        }

        /// <summary>
        /// Gets Proper Connection String based on config file settings
        /// </summary>
        /// <returns>connection string</returns>
        public String getConnection()
        {
            // Every branch of the switch below overwrites this initial value.
            String strRet = "ipc://localhost/RemoteExchangeSession";
            String strChannel = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel", "ipc");
            String strHost = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Host", "localhost");
            String strPort = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port", "9999");
            // A non-numeric Port makes this throw FormatException, which reaches the catch in
            // CreateConn.
            int port = Convert.ToInt32(strPort);

            switch(strChannel)
            {
                case "tcp":
                    strRet = "tcp://" + strHost + ":" + strPort + "/RemoteExchangeSession";
                    break;
                case "http":
                    strRet = "http://" + strHost + ":" + strPort + "/RemoteExchangeSession";
                    break;
                case "ipc":
                    strRet = "ipc://" + strPort + "/RemoteExchangeSession";
                    break;
                default:
                    // DEFAULT: Considers Ipc as DEFAULT
                    strRet = "ipc://" + strPort + "/RemoteExchangeSession";
                    break;
            }

            return strRet;
        }
		
		/// <summary>
        /// Gets config value
		/// </summary>
		/// <param name="strFile">File Name</param>
		/// <param name="strName">Name</param>
		/// <param name="strDefault">Default</param>
		/// <returns>Value</returns>	
		public string getConfigValue(string strFile,string strName, string strDefault)
		{
			// Reads the whole file on every call. Returns the text after the first '=' on the
			// first line that contains strName anywhere, so a key that is a substring of another
			// key, or that appears in a value, can match an earlier line. A missing file or no
			// match returns strDefault. Example: "Port=9999" with strName "Port" gives "9999"; the
			// value is not trimmed.
			string strRet=strDefault;
			if (File.Exists(strFile))
			{
				string [] strConfig = File.ReadAllLines(strFile);
			
				for (int i =0;i<strConfig.Length;i++)
				{
					if (strConfig[i].Contains(strName))
					{
						int nPos = strConfig[i].IndexOf('=');
						// nPos > 0 skips lines with no '=' (IndexOf gives -1) and lines starting
						// with '='; an empty value is also skipped and the search continues.
						if (nPos > 0 && strConfig[i].Length > nPos)
						{
							string strRead = strConfig[i].Substring(nPos+1,strConfig[i].Length-nPos-1);
							if (strRead !="")
							{
								strRet = strRead ;
								break;
							}
						}
					}
				}
			}
			return strRet;
		}

		/// <summary>
		/// Creates connection
		/// </summary>
		public Boolean checkConn()
		{
			// Rebuilds the proxy and reopens the session with the stored credentials when there is
			// no connection, the proxy is null, or the remote session reports it is not opened;
			// otherwise it does nothing. It returns only _isConnected, so true does not mean Open
			// succeeded; _isOpened and SessionError tell that.
			if (!_isConnected)
			{
                CreateConn();
                Open(strFQDN, strDomain, strUser, strPassword);
			}
			else
			{
                if (exchSess.Equals(null))
				{
                    CreateConn();
                    Open(strFQDN, strDomain, strUser, strPassword);
				}
                else if (!exchSess.IsOpened)
				{
                    CreateConn();
                    Open(strFQDN, strDomain, strUser, strPassword);
				}
			}
            return _isConnected;
		}
		
		/// <summary>
		/// Opens a Connection to exchange
		/// </summary>
		/// <param name="fqdn">FQDN</param>
		/// <param name="domain">Domain</param>
		/// <param name="user">User Name</param>
		/// <param name="password">Password</param>
		public void Open(String fqdn, String domain, String user, String password)
		{
            // The remote Open is called only after CreateConn set _isConnected. Credentials are
            // stored only when the remote session then reports IsOpened, so a failed attempt keeps
            // the earlier values for later reconnects. A failure copies the remote SessionError
            // into _remError, and any exception, such as from an unreachable server, leaves its
            // message there.
            try
            {
                if (_isConnected)
                {
                    this.exchSess.Open(fqdn, domain, user, password);
                    if (this.exchSess.IsOpened)
                    {
                        this.strFQDN = fqdn;
                        this.strDomain = domain;
                        this.strUser = user;
                        this.strPassword = password;
                        this._isOpened = true;
                    }
                    else
                    {
                        this._isOpened = false;
                        this._remError = exchSess.SessionError;
                    }
                }
                else
                {
                    this._remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
                }
            }
            catch (Exception e)
            {
                this._remError = e.Message;
            }
		}
        public bool isConnected
        {
            get
            {
                return this._isConnected;
            }
        }
        public bool isOpened
        {
            get
            {
                return this._isOpened;
            }
        }
        public string SessionError
        {
            get
            {
                return this._remError;
            }
            set
            {
                // Writes the remote session's error first, so it needs a proxy from CreateConn; if
                // that remote call throws, _remError is not updated.
                this.exchSess.SessionError = value;
                this._remError = value;
            }
        }
		/// <summary>
		/// With this function all the child objects under given parents will be retrieved
		/// </summary>
        public void GetChildNodes(String strNodeType, String strNodeName)
		{
			try
			{	
                // checkConn may reconnect and reopen before the remote call. The remote call's
                // result is not returned here, and an exception is reported through _remError with
                // its message appended.
                if (checkConn())
					exchSess.GetChildNodes(strNodeType, strNodeName);
				else
					_remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
			}
			catch(Exception e)
			{
                _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager, Err: " + e.Message;
			}

		}

        public bool isExchOpened()
        {
            // Reads the remote flag directly without checkConn, so exchSess must already have been
            // set by CreateConn.
            return exchSess.IsOpened;
        }

        public bool isProcessRunning
        {
            get
            {
                // Like the other pass-through properties in this class, this reads the remote
                // session directly without checkConn and requires a proxy from CreateConn.
                return exchSess.isProcessRunning;
            }
        }

        public String[] getNodeList()
        {
            String[] arrRet;
            if (checkConn())
            {
                arrRet = exchSess.getNodeList;
            }
            else
            {
                // On connection failure the caller gets a one-element array holding an error text
                // instead of null or an empty array, so not every entry is a node name.
                arrRet = new String[]{"Error in Connecting"};
                _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
            }
            return arrRet;
        }

        public bool isBackupRunning
        {
            get
            {
                return exchSess.isBackupRunning;
            }
        }

        public void cancelBackup()
        {
            // When checkConn fails the cancel is skipped; only the messages left by CreateConn or
            // Open remain in _remError.
            if (checkConn())
            {
                exchSess.cancelBackup();
            }
        }

        public bool hasBackupErrors
        {
            get
            {
                // The backup status properties below forward both get and set straight to the
                // remote session.
                return exchSess.hasBackupErrors;
            }
            set
            {
                exchSess.hasBackupErrors = value;
            }
        }

        public string BackupErrorMessage
        {
            get
            {
                return exchSess.BackupErrorMessage;
            }
            set
            {
                exchSess.BackupErrorMessage = value;
            }
        }

        public void getBackupError()
        {

        }

        public bool hasBackupWarning
        {
            get
            {
                return exchSess.hasBackupWarning;
            }
            set
            {
                exchSess.hasBackupWarning = value;
            }
        }

        public string BackupWarningMessage
        {
            get
            {
                return exchSess.BackupWarningMessage;
            }
            set
            {
                exchSess.BackupWarningMessage = value;
            }
        }

        public double SubObjectCount
        {
            get
            {
                return exchSess.SubObjectCount;
            }
            set
            {
                exchSess.SubObjectCount = value;
            }
        }

        public double SubObjectDoneCount
        {
            get
            {
                return exchSess.SubObjectDoneCount;
            }
            set
            {
                exchSess.SubObjectDoneCount = value;
            }
        }

        public String CBackupObject
        {
            get
            {
                return exchSess.CBackupObject;
            }
            set
            {
                exchSess.CBackupObject = value;
            }
        }
        public String getBackupInfo()
        {
            if (checkConn())
            {
                return exchSess.getBackupInfo();
            }
            // An empty string is returned when checkConn reports no connection.
            return "";

        }
        public bool isBackupSuccess
        {
            get
            {
                return exchSess.isBackupSuccess;
            }
        }

        public void initiateBackup(String strNodeType, String strNodeName, String strSaveNode, String TempPath, String strBackupPath, Boolean oMode, Int64 SetID, String mdbPath, String exList)
        {
            try
            { 
				// LoadRegistry refreshes the static database settings that IncrementalFromMDB
				// reads, so it runs first. Example: strNodeType "Mailbox" and strNodeName "Sales"
				// give the prefix "Exchange Server\Mailbox\Sales", matched against the catalog's
				// File column.
				LoadRegistry();
                String FilePath = @"Exchange Server\" + strNodeType + @"\" + strNodeName;
                IncrementalFromMDB(mdbPath, SetID, FilePath);
            }
            catch (Exception) 
            { 
            
            }
            // Any exception while preparing ExchIncremental.ini is ignored above, so the remote
            // backup still starts, but only when checkConn reports a connection.
            if (checkConn())
            { 
                exchSess.initiateBackup(strNodeType, strNodeName, strSaveNode, TempPath, strBackupPath, oMode, SetID, mdbPath, exList);
	        }
        }

        private static string EscapeQuote(string value, string quote)
        {
            // Doubles each occurrence of the quote character so the value can sit inside a literal
            // delimited by that character; for example O'Neil with "'" becomes O''Neil. Null is
            // returned unchanged.
            return value == null ? value : value.Replace(quote, quote + quote);
        }

        public void IncrementalFromMDB_OLD(String filepath, Int64 lngSetID, String SearchStr)
        {
            // Same steps as IncrementalFromMDB, but always against the Jet backup.mdb and without
            // logging: distinct File values under SearchStr first, then for each file the Date of
            // its first row with a parseable date.
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Recordset rs = new ADODB.Recordset();
            String strSQL = null;
            Int32 iCount = 0;
            Int32 iLimit = 0;

            String incFolder = filepath.Replace("Backup.mdb", "");
            string iniFileName = Path.Combine(incFolder, "ExchIncremental.ini");
            string backupMdb = Path.Combine(incFolder, "backup.mdb");

            object def = iCount;

			try
			{
				RegistryKey remoteKey = Registry.LocalMachine;
				RegistryKey subkey = remoteKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
				object limit = subkey.GetValue("IncrementLimit", def);
				iLimit = Convert.ToInt32(limit);
			}
			catch (Exception)
			{
				iLimit = 0;
			}
            ArrayList colMDBFiles = new ArrayList();

            string ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + backupMdb;

            try
            {
                cn.Open(ConnString, "", "", 0);
                strSQL = "select DISTINCT File AS OrgFile from [Catalog] where [File] LIKE '" + EscapeQuote(SearchStr, "'") + "%' AND TrfResult=0 AND SetNameID=" + lngSetID + " AND Filename NOT LIKE '%.EML.item.rbexag'";
                rs.Open(strSQL, cn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
                String sOrgFile = null;
                try
                {
                    File.Delete(iniFileName);
                }
                catch (Exception ex)
                {
                    File.AppendAllText(Path.Combine(filepath, "ExchRemoteClientError.txt"), "Error in deleting ExchIncremental File, Error: " + ex.Message);
                }
                while (!rs.EOF)
                {
                    sOrgFile = rs.Fields[0].Value.ToString();
                    colMDBFiles.Add(sOrgFile);
                    rs.MoveNext();
                }
                rs.Close();
                foreach (String strFile in colMDBFiles)
                {
                    strSQL = "select File, Filename from [Catalog] where File=\"" + EscapeQuote(strFile, "\"") + "\" AND TrfResult=0 AND SetNameID=" + lngSetID + " AND Filename NOT LIKE '%.EML.item.rbexag' ORDER BY DateStamp DESC";
                    rs.Open(strSQL, cn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
                    while (!rs.EOF)
                    {
                        iCount = iCount + 1;
                        if (iCount == iLimit)
                            break;
                        String val = GetDateFromFile(rs.Fields[1].Value.ToString());
                        sOrgFile = rs.Fields[0].Value.ToString();
                        if (val != null)
                        {
                            WritePrivateProfileString(sOrgFile, "Date", val, iniFileName);
                            break;
                        }
                        rs.MoveNext();
                    }
                    rs.Close();
                }
                cn.Close();
            }
            catch (Exception ex)
            {
                File.AppendAllText(Path.Combine(filepath, "ExchRemoteClientError.txt"), "Error in querying backup.mdb for Incremental Dates, Error: " + ex.Message);
            }
        }

        public void IncrementalFromMDB(String filepath, Int64 lngSetID, String SearchStr)
        {
            // Rebuilds ExchIncremental.ini. It lists every distinct catalog File starting with
            // SearchStr for this set with TrfResult=0, excluding names ending in .EML.item.rbexag.
            // For each file it then walks the rows newest first and writes the first date
            // GetDateFromFile accepts as a Date key in a section named after the File. Files
            // without a parseable date get no section, and errors go to ExchRemoteClientError.txt
            // instead of being thrown.
            ADODB.Connection cn = new ADODB.Connection();
            ADODB.Recordset rs = new ADODB.Recordset();
            String strSQL = null;
            Int32 iCount = 0;
            Int32 iLimit = 0;

            // Removes "Backup.mdb" (case-sensitive), so filepath can be the folder or the database
            // path; for example D:\Cat\Backup.mdb becomes D:\Cat\, giving
            // D:\Cat\ExchIncremental.ini.
            String incFolder = filepath.Replace("Backup.mdb", "");
            string iniFileName = Path.Combine(incFolder, "ExchIncremental.ini");
            string backupMdb = Path.Combine(incFolder, "backup.mdb");

            object def = iCount;

            // IncrementLimit is read from HKLM; if the key or value is missing or not numeric, the
            // exception is caught and iLimit stays 0.
            try
            {
                RegistryKey remoteKey = Registry.LocalMachine;
                RegistryKey subkey = remoteKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
                object limit = subkey.GetValue("IncrementLimit", def);
                iLimit = Convert.ToInt32(limit);
            }
            catch (Exception)
            {
                iLimit = 0;
            }
            ArrayList colMDBFiles = new ArrayList();

            string ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + backupMdb;

            try
            {
                // strDBType "1", set by LoadRegistry, selects SQL Server through SQLOLEDB; any
                // other value uses the Jet provider on backup.mdb. Windows integrated security is
                // used unless both DBUser and DBPass are non-empty, in which case they go into the
                // connection string.
                if (strDBType == "1")
                {
                    ConnString = "Provider=SQLOLEDB.1;Data Source=" + sqlDBServer + ";Initial Catalog=" + sqlDBName + ";Integrated Security=SSPI;Persist Security Info=False;Connection Timeout=0;";
                    if (!String.IsNullOrEmpty(sqlDBUser) && !String.IsNullOrEmpty(sqlDBPass))
                    {
                        ConnString = "Provider=SQLOLEDB.1;Data Source=" + sqlDBServer + ";User ID=" + sqlDBUser + ";Password=" + sqlDBPass + ";Initial Catalog=" + sqlDBName + ";Connection Timeout=0;";
                    }
                    // The logged string shows asterisks in place of the password, while the
                    // connection itself uses the real value.
                    WriteLog("SQL - ConnectionString : " + ConnString.Replace(";Password=" + sqlDBPass + ";", ";Password=****;"), 0);
					cn.Open(ConnString, "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);
				}
                else
                {
                    WriteLog("MDB - ConnectionString : " + ConnString, 0);
                    cn.Open(ConnString, "", "", 0);
                }
                if (strDBType == "1")
                {
                    strSQL = "select DISTINCT [File] AS OrgFile from [Catalog] where [File] LIKE '" + EscapeQuote(SearchStr, "'") + "%' AND TrfResult=0 AND SetNameID=" + lngSetID + " AND [Filename] NOT LIKE '%.EML.item.rbexag'";
                }
                else
                {
                    strSQL = "select DISTINCT [File] AS OrgFile from [Catalog] where [File] LIKE '" + EscapeQuote(SearchStr, "'") + "%' AND TrfResult=0 AND SetNameID=" + lngSetID + " AND [Filename] NOT LIKE '%.EML.item.rbexag'";
                }
                WriteLog("IncrementalFromMDB() - strSQL : " + strSQL, 0);
                rs.Open(strSQL, cn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
                String sOrgFile = null;
                try
                {
                    // Deleting the old file first means files no longer in the catalog leave no
                    // Date entries behind. File.Delete does not throw when the file is absent;
                    // other failures are logged and the run continues.
                    File.Delete(iniFileName);
                }
                catch (Exception ex)
                {
                    File.AppendAllText(Path.Combine(filepath, "ExchRemoteClientError.txt"), "Error in deleting ExchIncremental File, Error: " + ex.Message);
                }
                // All distinct names are read into colMDBFiles before the per-file queries,
                // because the same Recordset object is reopened for each of them.
                while (!rs.EOF)
                {
                    sOrgFile = rs.Fields[0].Value.ToString();
                    colMDBFiles.Add(sOrgFile);
                    rs.MoveNext();
                }
                rs.Close();
                foreach (String strFile in colMDBFiles)
                {
                    if (strDBType == "1")
                    {
                        // The SQL Server branch delimits the literal with single quotes and the
                        // Jet branch with double quotes; EscapeQuote doubles whichever quote is
                        // used.
                        strSQL = "select [File], [Filename] from [Catalog] where [File]='" + EscapeQuote(strFile, "'") + "' AND TrfResult=0 AND SetNameID=" + lngSetID + " AND [Filename] NOT LIKE '%.EML.item.rbexag' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        strSQL = "select [File], [Filename] from [Catalog] where [File]=\"" + EscapeQuote(strFile, "\"") + "\" AND TrfResult=0 AND SetNameID=" + lngSetID + " AND [Filename] NOT LIKE '%.EML.item.rbexag' ORDER BY DateStamp DESC";
                    }
                    WriteLog("IncrementalFromMDB() - strSQL-1 : " + strSQL, 0);
                    rs.Open(strSQL, cn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, 0);
                    while (!rs.EOF)
                    {
                        // iCount is shared across all files, and only an exact match with iLimit
                        // breaks the loop; with the default limit 0 it never matches, because
                        // iCount is already 1 on the first row.
                        iCount = iCount + 1;
                        if (iCount == iLimit)
                            break;
                        // Column 1 is Filename, from which the date is parsed; column 0 is the
                        // File value used as the INI section name.
                        String val = GetDateFromFile(rs.Fields[1].Value.ToString());
                        if (val != null)
                        {
                            if (!String.IsNullOrEmpty(val))
                            {
                                WriteLog("IncrementalFromMDB() - strDt : " + val, 0);
                                sOrgFile = rs.Fields[0].Value.ToString();
                                WriteLog("IncrementalFromMDB() - strFile : " + sOrgFile, 0);
                            }
                            // Rows arrive ordered by DateStamp descending, so breaking after the
                            // write keeps only the newest dated row per file.
                            WritePrivateProfileString(sOrgFile, "Date", val, iniFileName);
                            break;
                        }
                        rs.MoveNext();
                    }
                    rs.Close();
                }
                cn.Close();
            }
            catch (Exception ex)
            {
                File.AppendAllText(Path.Combine(filepath, "ExchRemoteClientError.txt"), "Error in querying backup.mdb for Incremental Dates, Error: " + ex.Message);
            }
        }

        public String GetDateFromFile_OLD(String strFile)
        {
            String strDt = null;
            // Same parsing as GetDateFromFile, without the logging.
            String strAft = strFile.Substring(strFile.LastIndexOf("\\") + 1);
            String strName = strAft.Substring(strAft.LastIndexOf("@") + 1);
            String strDtPrev = strName.Replace(".rbexag", "");
            if (strDtPrev.IndexOf("&#45") >= 0 & strDtPrev.IndexOf("&#58") >= 0)
            {
                String strDtDashes = strDtPrev.Replace("&#45","-");
                strDt = strDtDashes.Replace("&#58", ":");
                try
                {
                    Convert.ToDateTime(strDt);
                }
                catch (Exception)
                {
                    strDt = null;
                }
            }
            else
            {
                strDt = null;
            }
            return strDt;
        }

        public String GetDateFromFile(String strFile)
        {
            WriteLog("GetDateFromFile() strFile : " + strFile, 0);
            String strDt = null;
            // Keeps the text after the last backslash, then after the last '@', drops ".rbexag",
            // and turns &#45 into '-' and &#58 into ':'. The converted text is returned only when
            // both markers were present and Convert.ToDateTime accepts it; otherwise the result is
            // null. Example: ...\item@YYYY&#45MM&#45DD hh&#58mm&#58ss.rbexag yields "YYYY-MM-DD
            // hh:mm:ss". With no backslash or '@', LastIndexOf gives -1 and the whole string is
            // kept.
            String strAft = strFile.Substring(strFile.LastIndexOf("\\") + 1);
            WriteLog("GetDateFromFile() strName : " + strAft, 0);
            String strName = strAft.Substring(strAft.LastIndexOf("@") + 1);
            WriteLog("GetDateFromFile() strAft : " + strName, 0);
            String strDtPrev = strName.Replace(".rbexag", "");
            WriteLog("GetDateFromFile() strDtPrev : " + strDtPrev, 0);
            // The non-short-circuit & evaluates both IndexOf calls; both markers must be present.
            if (strDtPrev.IndexOf("&#45") >= 0 & strDtPrev.IndexOf("&#58") >= 0)
            {
                String strDtDashes = strDtPrev.Replace("&#45", "-");
                strDt = strDtDashes.Replace("&#58", ":");
                WriteLog("GetDateFromFile() strDt : " + strDt, 0);
                try
                {
                    // Parsing only checks the text, and the string, not the DateTime, is returned;
                    // Convert.ToDateTime follows the current culture, so acceptance depends on it.
                    DateTime dtRet = Convert.ToDateTime(strDt);
                    WriteLog("GetDateFromFile() dtRet : " + dtRet, 0);
                }
                catch (Exception ex)
                {
                    WriteLog("GetDateFromFile() Error : " + ex.Message.ToString(), 0);
                    strDt = null;
                }
            }
            else
            {
                strDt = null;
            }
            return strDt;
        }

        public bool startRestore(String strRestorePath, bool rOverwrite)
        {
            if (checkConn())
            {
                // Returns the remote result; on connection failure it returns false and sets
                // _remError.
                return exchSess.startRestore(strRestorePath, rOverwrite);
            }
            else
            {
                _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
                return false;
            }

        }
        public bool hasRestoreErrors
        {
            get
            {
                
                // The restore status properties forward get and set straight to the remote
                // session, so they also need a proxy from CreateConn.
                return exchSess.hasRestoreErrors;
            }
            set
            {
                exchSess.hasRestoreErrors = value;
            }
        }
        public string RestoreErrorMessage
        {
            get
            {
                return exchSess.RestoreErrorMessage;
            }
            set
            {
                exchSess.RestoreErrorMessage = value;
            }
        }

        public void initiateRestore(String strRestorePath,Boolean ROverwrite)
        {
            // When checkConn fails the restore is not started and no extra error text is set here.
            if (checkConn())
                exchSess.initiateRestore(strRestorePath,ROverwrite);
        }
        public bool isRestoreRunning
        {
            get
            {
                return exchSess.isRestoreRunning;
            }
        }
        public bool isRestoreSuccess
        {
            get
            {
                return exchSess.isRestoreSuccess;
            }
        }

        public void cancelRestore()
        {
            if (checkConn())
                exchSess.cancelRestore();
        }

		public static void LoadRegistry()
		{
			// Fills the static settings shared by all instances. An empty or missing registry
			// value leaves the previous value in place, and DBType becomes "0" when it was never
			// set. DBUser, DBPass and DBServer are read only when DBType is "1", while DBName and
			// LogLevel are always read. Every exception is swallowed.
			try
			{
				string st = string.Empty;

				st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "DBType", "");
				if (!string.IsNullOrEmpty(st))
				{
					strDBType = st;
				}
                if (strDBType == "")
                {
                    strDBType = "0";
                }
                if (strDBType == "1")
                {
                    st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "DBUser", "");
                    if (!string.IsNullOrEmpty(st))
                    {
                        sqlDBUser = st;
                    }

                    st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "DBPass", "");
                    if (!string.IsNullOrEmpty(st))
                    {
                        sqlDBPass = st;
                    }
                    st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "DBServer", "");
                    if (!string.IsNullOrEmpty(st))
                    {
                        sqlDBServer = st;
                    }
                }

				st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "DBName", "");
				if (!string.IsNullOrEmpty(st))
				{
					sqlDBName = st;
				}

				st = GetRegKeyValue(RBS_CLIENT_SETTINGS, "LogLevel", "");
				if (!string.IsNullOrEmpty(st))
				{
					strLogLevel = st;
				}

			}
			catch { }
		}

		public static string GetRegKeyValue(string Path, string Key, string sDefault)
		{
			string s = "";
			try
			{
				// Tries HKLM\SOFTWARE\<Path> and, only when that yields an empty string, the
				// Wow6432Node mirror. ReadRegistry already substitutes sDefault, so a non-empty
				// default would prevent the fallback; every call in this class passes "".
				s = ReadRegistry(Registry.LocalMachine, "SOFTWARE\\" + Path, Key, sDefault);

				if (string.IsNullOrEmpty(s))
				{
					s = ReadRegistry(Registry.LocalMachine, @"SOFTWARE\Wow6432Node\" + Path, Key, sDefault);
				}
			}
			catch
			{
				s = "";
			}
			return s;
		}

		public static string ReadRegistry(RegistryKey node, string nodepath, string keyname, string sDefault)
		{
			string keyvalue = "";
			try
			{
				// A missing subkey makes OpenSubKey return null and GetValue then throw; the catch
				// turns that into "", which becomes sDefault. Non-string values are converted with
				// Convert.ToString.
				RegistryKey nodeOpenkey = node.OpenSubKey(nodepath);
				keyvalue = Convert.ToString(nodeOpenkey.GetValue(keyname));
			}
			catch
			{
				keyvalue = "";
			}
			if (string.IsNullOrEmpty(keyvalue))
			{
				keyvalue = sDefault;
			}
			return keyvalue;
		}

		public static void WriteLog(string strMessage, int iLevel)
		{
			string strLogFileName = AppDomain.CurrentDomain.BaseDirectory;
			// One log file per day in the base directory: "RemoteExchClient_" plus the date as
			// yyyyMMdd (dashes removed from the format) plus ".log".
			strLogFileName = strLogFileName + @"RemoteExchClient_" + DateTime.Now.ToString("yyyy-MM-dd").Replace("-", "") + ".log";

			try
			{
				DateTime dt;
				dt = DateTime.Now;
				// Each message goes to the console and is appended to the file. The writer is
				// opened and closed for every message, and any I/O error is ignored.
				Console.WriteLine(dt.ToShortDateString() + " " + dt.ToLongTimeString() + " " + strMessage);
				StreamWriter sw;
				sw = new StreamWriter(strLogFileName, true);
				sw.Write(dt.ToShortDateString() + " " + dt.ToLongTimeString() + " : " + strMessage + Environment.NewLine);
				sw.Close();
				sw = null;
			}
			catch (Exception)
			{
				// Oh well, I tried..
			}

		}


    }
}

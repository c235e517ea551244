/*
 * Sets up Exchange mailbox users in bulk by sending PowerShell commands through a RemoteExec
 * session. CreateOUPS makes sure the ActiveDirectory module is loaded and creates an OU with
 * New-ADOrganizationalUnit if a lookup finds none. CreateUsers follows a different path: it loads
 * the Exchange snap-in, creates the OU through ADStore, and picks the first mailbox database. It
 * then loops, storing a new random password in the session variable $password before each
 * New-Mailbox command that reads it. Values placed in single-quoted command arguments go through
 * EscapeSingleQuoted first.
 */
using System;
using System.IO;
using System.Management.Automation;
using System.Collections.ObjectModel;

namespace lanriVik
{
    class UserBulkCreator
    {
        /// <summary>
        /// Session that runs every command. The $password variable lives in it between the two
        /// calls in the user loop.
        /// </summary>
        RemoteExec m_Exec;

        public UserBulkCreator(RemoteExec exec)
        {
            m_Exec = exec;
        }

        /// <summary>
        /// Returns false only when the ActiveDirectory module cannot be loaded. It returns true
        /// whether the OU already existed or was just created, even if creation returned no object.
        /// </summary>
        public bool CreateOUPS(string OUName, string DomainName, int UserCount, TextWriter outLog)
        {
            Mailbox.WriteLog("Calling CreateOUPS()...");

            // Runs before the module check, so system modules are loaded into the session first.
            m_Exec.ExecPWshellCommand("ImportSystemModules");
            outLog.WriteLine("Checking Active Directory powershell module.");
            Mailbox.WriteLog("Checking Active Directory powershell module.");
            Collection<PSObject> cmdOut = null;
            if (CheckAndInstallActiveDirectoryModule())
            {
                outLog.WriteLine("Active Directory powershell module installed.");
                Mailbox.WriteLog("Active Directory powershell module installed.");
            }
            else
            {
                outLog.WriteLine("Failed Active Directory powershell module installation. Make sure that the server have the Active Directory PowerShell Moduled Installed.");
                Mailbox.WriteLog("Failed Active Directory powershell module installation. Make sure that the server have the Active Directory PowerShell Moduled Installed.");
                return false;
            }

            outLog.WriteLine("Checking if the Organizacional Unit {0} exist.", OUName);
            Mailbox.WriteLog("Checking if the Organizacional Unit " + OUName + " exist.");
            // The OU name goes inside the double-quoted pattern of a single-quoted -Filter string,
            // so single quotes are doubled first. An empty result is taken to mean the OU does not
            // exist.
            cmdOut = m_Exec.ExecPWshellCommand(string.Format(GetADOrganizationalUnit, EscapeSingleQuoted(OUName)));

            if (cmdOut.Count == 0)
            {
                outLog.WriteLine("The Organizacional Unit {0} don't exist. Creating it ...", OUName);
                Mailbox.WriteLog("The Organizacional Unit " + OUName + " don't exist. Creating it ...");
                cmdOut = m_Exec.ExecPWshellCommand(string.Format(NewADOrganizationalUnit, EscapeSingleQuoted(OUName)));
                if (cmdOut.Count == 1)
                {
                    outLog.WriteLine("The Organizacional Unit {0} created", OUName);
                    Mailbox.WriteLog("The Organizacional Unit " + OUName + " created");
                }

                return true;
            }

            return true;
        }

        /// <summary>
        /// Create a set os users with a mailbox.
        /// </summary>
        /// <param name="OUName">Name of the Organizacional unit.</param>
        /// <param name="DomainName">Domaind name.</param>
        /// <param name="UserCount">User count to be created</param>
        public void CreateUsers(string OUName, string DomainName, int UserCount, TextWriter outLog)
        {
            // The steps run in a fixed order. The snap-in must be loaded before Exchange commands
            // run, the OU must exist before mailboxes go into it, and the database name must be
            // known before the loop builds New-Mailbox commands.
            Mailbox.WriteLog("Calling CreateUsers()...");
            Mailbox.WriteLog("Calling CreateUsers()...");
            Mailbox.WriteLog("OUName : " + OUName);
            Mailbox.WriteLog("DomainName : " + DomainName);
            Mailbox.WriteLog("UserCount : " + UserCount.ToString());

            try
            {
                outLog.WriteLine("Importing exchange snapin powershell modules...");
                Mailbox.WriteLog("Importing exchange snapin powershell modules...");
                m_Exec.ExecPWshellCommand(EXCHANGE_SNAPIN);

                outLog.WriteLine("Organizacional Unit {0}. Creating it ...", OUName);
                Mailbox.WriteLog("Organizacional Unit " + OUName + ". Creating it ...");

                // This uses directory services directly, not the PowerShell check in CreateOUPS.
                // On false, it returns without creating any user.
                if (ADStore.Intance.CreateOUInRoot(OUName) == false)
                {
                    outLog.WriteLine("Fail creating the Organizacional Unit {0}", OUName);
                    Mailbox.WriteLog("Fail creating the Organizacional Unit " + OUName);
                    return;
                }

                outLog.WriteLine("Organizacional Unit {0} created or already exist.", OUName);
                Mailbox.WriteLog("Organizacional Unit " + OUName + " created or already exist.");


                ///////Get database names
                outLog.WriteLine("Getting MailBox database");
                Mailbox.WriteLog("Getting MailBox database.");
                // Throws when no mailbox database is found. The catch below logs that and passes
                // it on.
                string mailboxDatabase = GetMailboxDataBaseName();
                Mailbox.WriteLog("mbx : " + mailboxDatabase);
                outLog.WriteLine("MailBox database used to create users will be: {0}", mailboxDatabase);
                Mailbox.WriteLog("MailBox database used to create users will be: " + mailboxDatabase);

                /////Create a password for the users
                System.Diagnostics.Debug.WriteLine(UsersPasswordForLog);
                // Only the masked command text, with asterisks in place of the value, is written
                // to the log.
                Mailbox.WriteLog("UsersPassword : " + UsersPasswordForLog);
                // Each user gets its own random password, set in the loop before its New-Mailbox,
                // because CreateMailbox reads $password rather than taking a value.

                outLog.WriteLine("Creating {0} users and mailboxes...", UserCount);
                Mailbox.WriteLog("UsersPassword : " + UsersPasswordForLog);

                //create the users
                string cmUsername = "John";
                // UserCount of zero or less creates nothing. Each name is "John_" followed by a
                // new GUID, such as "John_3f2504e0-4f89-11d3-9a0c-0305e82c3301". The name is made
                // of letters, digits, underscore and hyphens, so it is passed unquoted.
                for (int i = 0; i < UserCount; ++i)
                {
                    //set the loop to a unique user sequence number
                    Guid guid;
                    guid = Guid.NewGuid();

                    string userName = cmUsername + "_" + guid.ToString();
                    Mailbox.WriteLog("UserName : " + userName);

                    // The placeholders are filled in order: {0} user name, {1} domain, {2}
                    // database and {3} OU. The user name fills both the UPN and the alias, name,
                    // first, last and display names.
                    string createCmd = string.Format(CreateMailbox, userName, EscapeSingleQuoted(DomainName), EscapeSingleQuoted(mailboxDatabase), EscapeSingleQuoted(OUName));
                    System.Diagnostics.Debug.WriteLine(createCmd);
                    Mailbox.WriteLog("createCmd : " + createCmd);

                    m_Exec.ExecPWshellCommand(string.Format(UsersPassword, NewPassword()));
                    Collection<System.Management.Automation.PSObject> createRes = m_Exec.ExecPWshellCommand(createCmd);

                    // Exactly one returned object counts as success. Any other count leaves only
                    // the debug and log entries, and the loop goes on to the next user.
                    if (createRes.Count == 1)
                    {
                        outLog.WriteLine("Created user {0}", userName);
                        Mailbox.WriteLog("Created user " + userName);
                    }
                }
            }
            catch (Exception exc)
            {
                // Logged here so the failure is recorded before the exception goes back to the
                // caller.
                Mailbox.WriteLog("Error in CreateUsers(). Err --- " + exc.Message.ToString());
                throw exc;
            }
        }

        /// <summary>
        /// Get-Module lists only modules loaded in the session. If none is listed, an import is
        /// tried, then the list is read again. The method succeeds only when exactly one
        /// ActiveDirectory module is listed.
        /// </summary>
        private bool CheckAndInstallActiveDirectoryModule()
        {
            Mailbox.WriteLog("Error in CheckAndInstallActiveDirectoryModule().");
            Collection<PSObject> cmdOut = m_Exec.ExecPWshellCommand(GetModuleActiveDirectory);
            if (cmdOut.Count == 0)
                m_Exec.ExecPWshellCommand(ImportModuleActiveDirectory);

            cmdOut = m_Exec.ExecPWshellCommand(GetModuleActiveDirectory);
            return cmdOut.Count == 1;
        }

        /// <summary>
        /// Gets the mailbox database to where the users will be created
        /// </summary>
        /// <returns>A mailbox database name</returns>
        private string GetMailboxDataBaseName()
        {
            Mailbox.WriteLog("Error in GetMailboxDataBaseName().");
            Collection<PSObject> cmdOut = m_Exec.ExecExchangeCommand(GetMailboxDatabase);
            if (cmdOut.Count == 0)
            {
                Mailbox.WriteLog("Unable to get a mailbox database where the users will be created.");
                throw new Exception("Unable to get a mailbox database where the users will be created.");
            }

            // Takes the Name of the first database returned. The "as string" cast gives null if
            // that value is not a string.
            return cmdOut[0].Members["Name"].Value as string;
        }

        /// <summary>
        /// A single quote inside a PowerShell single-quoted string is written as two quotes, so
        /// "O'Neil" becomes "O''Neil". Null is returned unchanged.
        /// </summary>
        private static string EscapeSingleQuoted(string value)
        {
            if (value == null)
                return value;

            return value.Replace("'", "''");
        }

        /// <summary>
        /// A random password from a cryptographic generator, 21 characters with an upper case
        /// letter, a lower case letter, a digit and a hyphen, and no quote.
        /// </summary>
        private static string NewPassword()
        {
            // Positions 0 to 3 each draw from one set in turn, so every password starts with an
            // upper case letter, a lower case letter, a digit and a hyphen. Positions 4 to 20 draw
            // from all 64 characters, including "_". For example, byte 200 at position 0 gives 200
            // % 26 = 18, which is "S". Byte 70 at position 4 gives 70 % 64 = 6, which is "G". None
            // of the characters is a quote, so the password fits in the single-quoted
            // UsersPassword command without escaping.
            string[] sets = { "ABCDEFGHIJKLMNOPQRSTUVWXYZ", "abcdefghijklmnopqrstuvwxyz", "0123456789", "-" };
            string all = string.Concat(sets) + "_";
            byte[] bytes = new byte[21];
            using (var rng = new System.Security.Cryptography.RNGCryptoServiceProvider())
                rng.GetBytes(bytes);
            char[] chars = new char[bytes.Length];
            for (int i = 0; i < chars.Length; i++)
                chars[i] = i < sets.Length ? sets[i][bytes[i] % sets[i].Length] : all[bytes[i] % all.Length];
            return new string(chars);
        }

        
        /// <summary>
        /// Before using the commands import the Active directory powershell moduled.
        /// </summary>
        const string AdObjectInstanceCmd = "$domainObj = [ADSI]\" LDAP://{0}:389/ DC=demo, DC=com\"";
        const string AddOUCmd = "$domainObj.Create(\"OrganizationalUnit\",\"ou=UsersTest\")";
        const string AddOUUpdateCmd = "$domainGroup.SetInfo()";

        const string GetMailboxDatabase = "Get-MailboxDatabase";
        const string GetModuleActiveDirectory = "Get-Module ActiveDirectory";
        const string ImportModuleActiveDirectory = "Import-Module ActiveDirectory";
        /// <summary>
        /// The -like filter matches names under the search base at one level only.
        /// </summary>
        const string GetADOrganizationalUnit = "Get-ADOrganizationalUnit -Filter 'Name -like \"{0}\"' -SearchScope OneLevel";
        /// <summary>
        /// Stores the password in the session variable that CreateMailbox reads through -Password
        /// $password.
        /// </summary>
        const string UsersPassword = "$password = convertto-securestring -String '{0}' -AsPlainText -Force";
        const string UsersPasswordForLog = "$password = convertto-securestring -String ******** -AsPlainText -Force";
        const string NewADOrganizationalUnit = "New-ADOrganizationalUnit '{0}'";
        /// <summary>
        /// The user is not required to change the password at first logon.
        /// </summary>
        const string CreateMailbox = "New-Mailbox -UserPrincipalName '{0}@{1}' -Alias {0} -Database '{2}' -Name {0} -OrganizationalUnit '{3}' -Password $password -FirstName {0} -LastName {0} -DisplayName {0} -ResetPasswordOnNextLogon $false";
        const string EXCHANGE_SNAPIN = "Add-PSSnapin Microsoft.Exchange.Management.PowerShell.E2010";
    }
}

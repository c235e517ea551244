/*
 * Finds Active Directory domains and organizational units and reads group membership, all through
 * System.DirectoryServices. Anything that needs "the root" uses FirstDomain, which lists the
 * current forest's domains again on every access and takes the first one. CreateOUInRoot and
 * AddOUToRoot both add an organizationalUnit directly under that domain, and only CreateOUInRoot
 * checks first whether it exists. Groups follows memberOf values, and can follow them through
 * nested groups. FindUser turns an account name into a full LDAP URI on the same host as a given
 * search root.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using System.Collections;

namespace lanriVik
{
    public class ADStore
    {
        /// <summary>
        /// Builds one DirectoryEntry per domain in the forest of the current security context, in
        /// the order the forest's domain collection lists them.
        /// </summary>
        public static List<DirectoryEntry> EnumerateDomains()
        {
            List<DirectoryEntry> defDom = new List<DirectoryEntry>();
            Forest currentForest = Forest.GetCurrentForest();
            DomainCollection myDomains = currentForest.Domains;
            foreach (Domain objDomain in myDomains)
            {
                defDom.Add(objDomain.GetDirectoryEntry());
            }
            return defDom;
        }

        /// <summary>
        /// Adds the OU without checking whether it already exists. CommitChanges is what writes it
        /// to the directory; the Add call alone does not.
        /// </summary>
        public void AddOUToRoot(string name)
        {
            DirectoryEntry newEntry = FirstDomain.Children.Add("OU=" + name, "OrganizationalUnit");
            newEntry.CommitChanges();
        }

        /// <summary>
        /// Checks only the direct children of the entry at LdapPath and does not descend further. A
        /// null path gives null, while a path with no matching children gives an empty list.
        /// </summary>
        public List<DirectoryEntry> AllADObjectsByClassType(string LdapPath, string schemaClassName)
        {
            if (LdapPath != null)
            {
                List<DirectoryEntry> deList = new List<DirectoryEntry>();
                DirectoryEntry mydeDirectoryEntry = new DirectoryEntry(LdapPath);

                foreach (DirectoryEntry deChild in mydeDirectoryEntry.Children)
                {
                    string deSchemaClassName = deChild.SchemaClassName;
                    // Both class names are lower-cased, so "organizationalUnit" matches
                    // "OrganizationalUnit".
                    if (deSchemaClassName.ToLower().Equals(schemaClassName.ToLower()))
                        deList.Add(deChild);
                }

                return deList;
            }

            return null;
        }

        /// <summary>
        /// Calls EnumerateDomains on every read, so each use queries the forest again. It gives
        /// null when the forest has no domains.
        /// </summary>
        public DirectoryEntry FirstDomain
        {
            get
            {
                List<DirectoryEntry> list = EnumerateDomains();
                if (list.Count == 0)
                    return null;

                return list[0];
            }
        }

        /// <summary>
        /// Shared instance used by UserBulkCreator. The class has no fields, so every caller sees
        /// the same behaviour.
        /// </summary>
        public static readonly ADStore Intance = new ADStore();

        /// <summary>
        /// Children.Find throws a DirectoryServicesCOMException when the OU is not found. Reaching
        /// the return therefore means the OU already existed. When FirstDomain is null, it returns
        /// false before any search.
        /// </summary>
        public bool CreateOUInRoot(string name)
        {
            try
            {
                if (FirstDomain == null)
                    return false;

                //verificar se esssa OU já existe
                DirectoryEntry newEntry = FirstDomain.Children.Find("OU=" + name, "OrganizationalUnit");
                return true;
            }
            catch (System.DirectoryServices.DirectoryServicesCOMException comExc)
            {
                // -2147016656
                if (comExc.ErrorCode == -2147016656)
                {
                    // Creation happens only when the COM error code is the one tested above. Any
                    // other COM error skips straight to the re-check below.
                    DirectoryEntry newEntry = FirstDomain.Children.Add("OU=" + name, "OrganizationalUnit");
                    newEntry.CommitChanges();
                }

                try
                {
                    // Whether creation ran or not, the result comes from a second lookup: true
                    // only if the OU can now be found.
                    FirstDomain.Children.Find("OU=" + name, "OrganizationalUnit");
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Depth-first walk of the whole subtree under de. Every descendant whose class name
        /// matches, ignoring case, is appended to objectList, which the caller must create before
        /// the call.
        /// </summary>
        public void AllADObjectsByClassType(DirectoryEntry de, string schemaClassName, ref List<DirectoryEntry> objectList)
        {
            if (de.Children != null)
            {
                foreach (DirectoryEntry deChild in de.Children)//todos os de
                {
                    string deSchemaClassName = deChild.SchemaClassName;
                    if (deSchemaClassName.ToLower().Equals(schemaClassName.ToLower()))
                    {
                        objectList.Add(deChild);
                    }
                    AllADObjectsByClassType(deChild, schemaClassName, ref objectList);
                }
            }
        }

        /// <summary>
        /// With recursive set, the result also includes the groups those groups belong to. The
        /// values are memberOf strings (distinguished names), not LDAP paths.
        /// </summary>
        public ArrayList Groups(string userDn, bool recursive)
        {
            ArrayList groupsArray = new ArrayList();
            return AttributeValuesMultiString("memberOf", userDn, groupsArray, recursive);
        }

        /// <summary>
        /// If the attribute has no value, Value is null and ToString throws, so the method only
        /// returns for set attributes.
        /// </summary>
        private string AttributeValuesSingleString(string attributeName, string objectDn)
        {
            string returnAttribute = "";

            DirectoryEntry directoryEntryTemp = new DirectoryEntry(objectDn);
            returnAttribute = directoryEntryTemp.Properties[attributeName].Value.ToString();
            directoryEntryTemp.Close();
            directoryEntryTemp.Dispose();
            return returnAttribute;
        }

        private ArrayList AttributeValuesMultiString(string attributeName, string objectDn, ArrayList valuesCollection, bool recursive)
        {
            DirectoryEntry directoryEntryTemp = new DirectoryEntry(objectDn);

            PropertyValueCollection valueCollectionTemp = directoryEntryTemp.Properties[attributeName];

            IEnumerator enumeratorTemp = valueCollectionTemp.GetEnumerator();

            while (enumeratorTemp.MoveNext())
            {
                if (enumeratorTemp.Current != null)
                {
                    // Skipping values already collected keeps each group once. It also stops the
                    // recursion when groups are members of each other.
                    if (!valuesCollection.Contains(enumeratorTemp.Current.ToString()))
                    {
                        valuesCollection.Add(enumeratorTemp.Current.ToString());

                        if (recursive)
                        {
                            AttributeValuesMultiString(attributeName, "LDAP://" + enumeratorTemp.Current.ToString(), valuesCollection, true);
                        }
                    }
                }
            }

            directoryEntryTemp.Close();
            directoryEntryTemp.Dispose();

            return valuesCollection;
        }

        /// <summary>
        /// Given "CORP\jsmith", IndexOf finds the backslash and Substring keeps "jsmith". Without a
        /// backslash, IndexOf gives -1, the start index is 0, and the whole name is used.
        /// </summary>
        public Uri FindUser(string userAccount, DirectoryEntry root)
        {
            DirectorySearcher userSearch = new DirectorySearcher(root);
            string strLogin = userAccount.Substring(userAccount.IndexOf("\\") + 1);
            userSearch.Filter = "(SAMAccountName=" + EscapeLdapFilterValue(strLogin) + ")";
            userSearch.PropertiesToLoad.Add("distinguishedName");
            SearchResult UserDist = userSearch.FindOne();
            if (UserDist != null)
            {
                string distUser = UserDist.Properties["distinguishedName"][0].ToString();
                Uri adUri = new Uri(root.Path);
                string strHostname = root.Path.Replace(adUri.PathAndQuery, "");

                return new Uri(strHostname + "/" + distUser);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Replaces the characters that have meaning in an LDAP filter with a backslash and their
        /// hex code, so "a*b(c)" becomes "a\2ab\28c\29" and matches literally.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            StringBuilder escaped = new StringBuilder();
            foreach (char ch in value)
            {
                switch (ch)
                {
                    case '\\': escaped.Append("\\5c"); break;
                    case '*': escaped.Append("\\2a"); break;
                    case '(': escaped.Append("\\28"); break;
                    case ')': escaped.Append("\\29"); break;
                    case '\0': escaped.Append("\\00"); break;
                    default: escaped.Append(ch); break;
                }
            }
            return escaped.ToString();
        }
    }
}

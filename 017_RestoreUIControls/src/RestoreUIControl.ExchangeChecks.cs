/*
 * Tree-node lookups for the restore selection tree, registry checks of the plugin's settings, and
 * Exchange version detection that chooses a restore routine. FindByText and FindByTag walk
 * tvwSelection along a backslash-separated path, using GetChild to pull each segment. The registry
 * helpers read the settings key and the Exchange Server plugin key under LocalMachine, and return
 * a default when a key or value is missing. RestoreExch runs the same version checks inline and
 * sends the restore to RestoreExch2010 with a version string, or to RestoreExchange with a client
 * object.
 */
using System;
using System.Drawing;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using GlacialComponents.Controls;
using System.Security.Cryptography;
using System.Threading;
using RemoteExchClient;
using Microsoft.Win32;

namespace Restore.UIControls
{
	/// <summary>
	/// Summary description for RestoreUIControl.
	/// </summary>
	public partial class RestoreUIControl : System.Windows.Forms.UserControl
	{

		/// <summary>
		/// Matches nodes by Text. With cNode null, it picks the top-level node named by the tag's
		/// first segment and descends one level per further backslash. With cNode given, it checks
		/// only cNode's direct children against sNodeName. bRoot true stops at the starting node.
		/// </summary>
		private TreeNode FindByText(string sNodeName, string sNodeTag, bool bRoot, TreeNode cNode)
		{
			TreeNode newMatched = null;
			TreeNode root = null;                                
			TreeNodeCollection treeNodes = this.tvwSelection.Nodes;
			int pos = 0;
			string strRoot = sNodeTag;
			// The root segment is the text before the first backslash, or the whole tag when there
			// is none.
			pos = sNodeTag.IndexOf("\\");
			if (pos > 0)
			{
				strRoot = sNodeTag.Substring(0, pos);
			}
			if (cNode == null)
			{
				foreach (TreeNode node in treeNodes)
				{
					if (node.Text == strRoot)
					{
						root = node;
						break;
					}
				}
			}
			else
			{
				root = cNode;
			}
			if (!bRoot)
			{
				if (cNode == null)
				{
					// Searching from pos itself finds the same first backslash again, so the first
					// GetChild call uses that separator. For "Srv\DB\Store", GetChild runs at
					// positions 3 and 6, then IndexOf returns -1 and the loop ends.
					pos = sNodeTag.IndexOf("\\", pos);
					while (pos > 0)
					{
						strRoot = GetChild(sNodeTag, pos);
						if (strRoot != null)
						{
							// Reset for each segment, so a segment with no matching child leaves
							// root where it was and the walk goes on to the next segment.
							newMatched = null;
							foreach (TreeNode node in root.Nodes)
							{
								if (node.Text == strRoot)
								{
									newMatched = node;
									break;
								}
							}
							if (newMatched != null)
							{
								root = newMatched;
							}
						}
						pos = sNodeTag.IndexOf("\\", pos + 1);
					}
				}
				else
				{
					foreach (TreeNode node in root.Nodes)
					{
						if (node.Text == sNodeName)
						{
							newMatched = node;
							break;
						}
					}
					if (newMatched != null)
					{
						root = newMatched;
					}
				}
			}
			return root;
		}

		/// <summary>
		/// Same walk as FindByText, but it compares each node's Tag string instead of its Text.
		/// </summary>
		private TreeNode FindByTag(string sNodeName, string sNodeTag, bool bRoot, TreeNode cNode) //Finds the specifid tree node in list:
		{
			TreeNode newMatched = null;
			TreeNode root = null;
			TreeNode loopNode = null;                                                        
			TreeNodeCollection treeNodes = this.tvwSelection.Nodes;
			int pos = 0;
			string strRoot = sNodeTag;
			pos = sNodeTag.IndexOf("\\");
			if (pos > 0)
			{
				strRoot = sNodeTag.Substring(0, pos);
			}
			// Top-level tags carry a trailing backslash, so "Srv\DB" is looked up as "Srv\".
			if (!strRoot.EndsWith("\\"))
				strRoot = strRoot + "\\";

			if (cNode == null)
			{
				foreach (TreeNode node in treeNodes)
				{
					if (node.Tag.ToString() == strRoot)
					{
						root = node;
						break;
					}
				}
			}
			else
			{
				root = cNode;
			}
			if (!bRoot)
			{
				if (cNode == null)
				{                    
					// Math.Max keeps the start index valid when the tag has no backslash. Then pos
					// is -1, IndexOf from 0 also gives -1, and the loop is skipped.
					pos = sNodeTag.IndexOf("\\", Math.Max(pos, 0));
					while (pos > 0)
					{
						strRoot = GetChild(sNodeTag, pos);
						if (strRoot != null)
						{
							// newMatched is not reset here. If a segment has no match, root is set
							// again to the previous match, which it already holds.
							loopNode = root.FirstNode;
							while (loopNode != null)
							{
								if (loopNode.Tag.ToString() == strRoot)
								{
									newMatched = loopNode;
									break;
								}
								loopNode = loopNode.NextNode;
							}
							if (newMatched != null)
							{
								root = newMatched;
							}
						}
						pos = sNodeTag.IndexOf("\\", pos + 1);
					}
				}
				else
				{
					foreach (TreeNode node in root.Nodes)
					{
						// With a start node given, a child must carry the full sNodeTag as its
						// Tag, not just the name.
						if (node.Tag.ToString() == sNodeTag)
						{
							newMatched = node;
							break;
						}
					}
					if (newMatched != null)
					{
						root = newMatched;
					}
				}
			}
			return root;
		}

		public bool hasActDir(string sServer)
		{
			return hasActiveDirectory(sServer);
		}

		/// <summary>
		/// Returns true only when the value named strKey reads "true", in any case. strPath gets
		/// the value named strKey + "Path".
		/// </summary>
		private bool GetLocalBackupPath(ref string strPath, string strKey)
		{
			bool bStat = false;
			string sKeyStat = null;
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

				try
				{
					sKeyStat = rbSettings.GetValue(strKey).ToString();
					if (sKeyStat.ToLower() == "true")
					{
						bStat = true;
					}
					else
					{
						bStat = false;
					}
					strPath = rbSettings.GetValue(strKey + "Path").ToString();
				}
				catch (Exception )
				{
					bStat = false;
					strPath = "";
				}
			}
			catch (Exception )
			{
				bStat = false;
			}
			return bStat;
		}

		/// <summary>
		/// Returns the setting's text, or "0" when it is empty or cannot be read. If the outer
		/// catch is reached, the result stays null.
		/// </summary>
		private string GetRestoreOverrideStatus(string strKey)
		{
			string strReturn = null;
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

				try
				{
					strReturn = rbSettings.GetValue(strKey).ToString();
					if (strReturn == "")
					{
						strReturn = "0";
					}
				}
				catch (Exception )
				{
					strReturn = "0";
				}
			}
			catch (Exception )
			{
			}
			return strReturn;
		}

		public bool isExch2007()
		{
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
				// Only the text "true", in any case, counts. A missing key or value throws and
				// gives false.
				string sExch = rbSettings.GetValue("64Bit").ToString();
				if (sExch.ToLower() == "true")
				{
					return true; //Exchange 2007
				}
				return false;
			}
			catch (Exception )
			{
				return false;
			}
		}
		
		/// <summary>
		/// // Exchange 2010
		/// </summary>
		/// <returns></returns>
		public bool isExch2010()
		{
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
				// Any non-empty value counts as present, whatever it holds.
				string sExch = rbSettings.GetValue("exch2010").ToString();
				if (sExch != "")
				{
					return true; //Exchange 2010
				}
				return false;
			}
			catch (Exception )
			{
				return false;
			}
		}

		/// <summary>
		/// Exchange 2013 detection.
		/// </summary>
		/// <returns></returns>
		public bool isExch2013()
		{
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
				string sExch = rbSettings.GetValue("exch2013").ToString();
				if (sExch != "")
				{
					return true; // Exchange 2013
				}
				return false;
			}
			catch (Exception )
			{
				return false;
			}
		}

		/// <summary>
		/// // Exchange 2016
		/// </summary>
		/// <returns></returns>
		public bool isExch2016()
		{
			try
			{
				RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
				RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
				string sExch = rbSettings.GetValue("exch2016").ToString();
				if (sExch != "")
				{
					return true; //Exchange 2016
				}
				return false;
			}
			catch (Exception )
			{
				return false;
			}
		}

		/// <summary>
		/// The state argument is never read. Nothing happens unless the restore list holds Exchange
		/// items.
		/// </summary>
		private void RestoreExch(object state)
		{
			Manager.WriteLog("CALLING RestoreExch()..");
			bool bExch2007 = false;
			bool bExch2010 = false;
			bool bExch2013 = false;
			bool bExch2016 = false;


			if (cRestoreList.ExchRestoreCount() > 0)
			{
				try
				{
					try
					{
						RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
						RegistryKey rbSettings = regKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");
						// The checks run in order and later ones override earlier flags. exch2013
						// clears the 2016 flag and exch2016 clears the 2013 flag, so a 2016 value
						// wins over 2013. If a read throws, the checks after it are skipped and
						// the flags set so far are kept.
						string sExch = rbSettings.GetValue("64Bit").ToString();
						
						if (sExch.ToLower() == "true")
						{
							bExch2007 = true; //Exchange 2007
						}

						string sExchDataPath = rbSettings.GetValue("exch2010").ToString();
						if (sExchDataPath != "")
						{
							bExch2010 = true; //Exchange 2010
							bExch2013 = false;
							bExch2016 = false;

						}

						string sExchDataPath1 = rbSettings.GetValue("exch2013").ToString();
						if (sExchDataPath1 != "")
						{
							bExch2016 = false;
							bExch2013 = true; //Exchange 2013
							bExch2010 = true;
						}

						string sExchDataPath2 = rbSettings.GetValue("exch2016").ToString();
						if (sExchDataPath2 != "")
						{
							bExch2016 = true; // Exchange 2016
							bExch2013 = false;
							bExch2010 = true;
						}

					}
					catch (Exception )
					{
					}
					// Precedence is 2016, then 2013, then 2010, then 2007. For example, with
					// exch2010 and exch2013 set and no exch2016 value, the 2013 branch runs. The
					// three newest versions share RestoreExch2010 and differ only by the version
					// string.
					if (bExch2016)
					{
						Manager.WriteLog("Exchange 2016 detected", 0);
						this.RestoreExch2010("2016");
					}
					else if (bExch2013)
					{
						Manager.WriteLog("Exchange 2013 detected", 0);
						this.RestoreExch2010("2013");
					}
					else if (bExch2010)
					{
						Manager.WriteLog("Exchange 2010 detected", 0);
						this.RestoreExch2010("2010");
					}
					else if (bExch2007)
					{
						Manager.WriteLog("Exchange 2007 detected", 0);
						ExchangeClient cExchangeBackup = new ExchangeClient();
						this.RestoreExchange(cExchangeBackup);
					}
					else
					{
						// When no version flag is set, RestoreExchange gets an
						// ExchangeBackup.Session instead of an ExchangeClient.
						ExchangeBackup.Session cExchangeBackup = new ExchangeBackup.Session();
						this.RestoreExchange(cExchangeBackup);
					}
				}
				catch (Exception exc1)
				{
					Manager.WriteLog("Error in Exchange Restore: " + exc1.Message, 0);
				}
			}
		}
		
		public string GetUSerNameforExch2010(string UserName)
		{
			Manager.WriteLog("calling GetUSerNameforExch2010()");
			Manager.WriteLog("calling GetUSerNameforExch2010() => UserName : " + UserName);
			string strDomain = null, strFullName = null;

			strFullName = UserName;
			
			string[] sValues = null;

			sValues = strFullName.Split('\\');
			int pos;

			string strDomainName;

			//Split the string.
			strDomainName = null;

			for (pos = sValues.GetLowerBound(0); pos <= sValues.GetUpperBound(0); pos++)
			{
				if (pos == 0)
				{
					strDomainName = sValues[0];
					// The domain is lowercased and any ".local" is removed. ".local" is added back
					// when none of the listed suffixes (.com, .co., .se, .net, .au, .ca) appears
					// in it.
					strDomainName = strDomainName.ToLower().Replace(".local", "");
					if(strDomainName.IndexOf(".local", 0)+1 !=0)
					{
						strDomainName = strDomainName.ToLower().Replace(".local", "");
						strDomainName = strDomainName + ".local";
					}
					else if ((strDomainName.IndexOf(".com", 0)+1==0) && (strDomainName.IndexOf(".co.", 0)+1==0) && (strDomainName.IndexOf(".se", 0)+1==0) && (strDomainName.IndexOf(".net", 0)+1==0) && (strDomainName.IndexOf(".au", 0)+1==0) && (strDomainName.IndexOf(".ca", 0)+1==0))
					{
						strDomainName = strDomainName.ToLower().Replace(".local", "");
						strDomainName = strDomainName + ".local";
					}
				}
				if (pos == 1)
				{
					// Despite its name, strDomain holds the user part after the backslash.
					// Segments after the second are ignored.
					strDomain = sValues[1];
				}
			}

			Manager.WriteLog("RestoreExch2010() => strDomain : " + strDomainName);

			Manager.WriteLog("RestoreExch2010() => strUser : " + strDomain);

			strFullName = strDomainName + "\\" + strDomain;
			return strFullName;
		}
	}
}

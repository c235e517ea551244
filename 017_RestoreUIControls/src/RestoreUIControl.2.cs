using System;
using System.Drawing;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using RBSysLibNet82;
using GlacialComponents.Controls;
using System.IO;
using System.Resources;


namespace Restore.UIControls
{
  public partial class RestoreUIControl : System.Windows.Forms.UserControl
  {
    #region User Code
    /// <summary>
    /// Starts a restore of the checked items. It asks any redirect, VHD/volume, format, plugin and
    /// PST questions first, and any declined or cancelled dialog returns before the restore starts.
    /// The work itself begins when tmrRestore is enabled at the end.
    /// </summary>
    private void btnRestore_Click(object sender, System.EventArgs e)
    {
      #region Customized Languages
      string sMsg="";
      string sMsgTitle="";
      string sVHDMsg="";
      string sVHDTitle="";
      string sFormatTitle="";
      string sFormatMsg="";
      #endregion
      bool bContinue=true;
      Manager.bSReConnect=true;
      // These thread pool limits apply to the whole process, not only to this restore. Min is set
      // before max so the max call is not made while the old minimum is higher.
      ThreadPool.SetMinThreads(2,2);
      ThreadPool.SetMaxThreads(2,2);

      if(cRestoreList.Count>0)
      {
        //Read override file
        string sOverride="";
        try
        {
          // An empty machine name opens the local machine's hive.
          RegistryKey rk=RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,"");
          RegistryKey key = rk.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
          // A missing key or value throws here and falls to the catch, which uses the C: folder.
          sOverride=key.GetValue("ApplicationFolder").ToString();
          if(!string.IsNullOrEmpty(sOverride))
          {
            // Keeps only the first two characters, the drive part of a path such as "D:\...". A
            // value shorter than two characters throws and also falls back to C:.
            sOverride = sOverride.Substring(0,2)+@"RestoreControloverride";
            // An empty ApplicationFolder skips this block, so sOverride stays empty and is passed
            // on as is.
            if(!Directory.Exists(sOverride))
              sOverride="C:\\RestoreControloverride";
          }
        }
        catch (Exception ex)
        {
          sOverride="C:\\RestoreControloverride";
        }

        //Redirect the restore logic for plugins
        if(strRedirect == "" && cmbBackupset.Text == "VMware")
        {
          string smsg = "Redirect VM Restore";;
          string stmsg = "VMware cannot be restored to original location. Please redirect the restore to another location";

         if(bLoadCustom)
         {
           stmsg = GetIniFileString(langfile,"restore","VMBackupMessage1","VMware cannot be restored to original location. Please redirect the restore to another location");
           smsg = GetIniFileString(langfile,"restore","Redirect\u00A0","Redirect")+" VM "+ GetIniFileString(langfile,"restore","Restore","Restore");
         }
         else
         {
           stmsg = "VMware cannot be restored to original location. Please redirect the restore to another location";
           smsg = "Redirect VM Restore";
         }

          if(DialogResult.OK == MessageBox.Show(stmsg, smsg,MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk))
          {
            if(DialogResult.OK == fldrRestore.ShowDialog())
            {                
              strRedirect = fldrRestore.SelectedPath;
              Manager.strVMBackupPath = strRedirect;
              Manager.sDPathNew = strRedirect;
              // Saving the folder to the registry is best effort. If it fails, the restore still
              // uses the in-memory strRedirect.
              RegistryKey rk=RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,"");
              RegistryKey key = rk.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
              try
              {
                key.SetValue("RestoreFolder",strRedirect);
              }
              catch (Exception)
              {
              }

           // This branch is reached when the folder dialog returns OK with an empty SelectedPath.
           if (strRedirect=="")
             {
	                if(bLoadCustom)
		            {
                 lblRedirect.Text =  GetIniFileString(langfile,"restore","lblRedirect","Restore to: Original Location");
                }else
                {
                  lblRedirect.Text =  "Restore to: Original Location";
                }
             }
             else if(strRedirect.Length> 40)
             {
                if(bLoadCustom)
                {
                  lblRedirect.Text =  GetIniFileString(langfile,"restore","RestoreTo","Restore to: ") + strRedirect.Substring(0,19) + "...";
                  lblRedirect.ToolTipText = strRedirect;
                  txtRedirectLocation.Text = strRedirect.Substring(0,29) + "...";
                }
                else
                {
                  lblRedirect.Text =  "Restore to: " + strRedirect.Substring(0,19) + "...";
                  lblRedirect.ToolTipText = strRedirect;
                  txtRedirectLocation.Text = strRedirect.Substring(0,29) + "...";
                } 
             }
             else
             {
                 if(bLoadCustom)
                  {
                  lblRedirect.Text =  GetIniFileString(langfile,"restore","RestoreTo","Restore to: ") + strRedirect;
                  }
                  else
                  {
                  lblRedirect.Text = "Restore to: " + strRedirect;
                  }
              txtRedirectLocation.Text = strRedirect;
             }
            }
            else
            {
              return;
            }
           }
           else
            {
              return;
            }
        } 

        // Override values are loaded once, before the image, plugin and Exchange questions.
        cRestoreList.GetOverrideVaues(sOverride,"Override.ini");

        //Full Image Backup: restore to VHD file or to a volume
        if(bBMRItemSelected)
        {
          if(bLoadCustom)
          {
            sVHDMsg = GetIniFileString(langfile,"restore","VHDMessage1","Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.")
              + "\n" + GetIniFileString(langfile,"restore","VHDMessage2","Select 'Yes' to restore the selected volume as a VHD file.")
              + "\n" + GetIniFileString(langfile,"restore","VHDMessage3","Select 'No' to restore as a Volume.")
              + "\n\n" + GetIniFileString(langfile,"restore","VHDMessage4","Warning :  Volume Restore will format the destination (target) volume before restoring the data.")
              + " " + GetIniFileString(langfile,"restore","VHDMessage5","All existing data will be over-written with the data in the backup file.")
              + "\n" + GetIniFileString(langfile,"restore","VHDMessage6","Note : Minimum free space required for restore is ")
              + lblBytesSelected.Text.ToString();
            sVHDTitle = "Full Image Backup - " + GetIniFileString(langfile,"restore","Restore","Restore") + " "
              + GetIniFileString(langfile,"restore","to","to") + " VHD "
              + GetIniFileString(langfile,"restore","file","file") + "?";
          }
          else
          {
            sVHDMsg = "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.\nSelect 'Yes' to restore the selected volume as a VHD file.\nSelect 'No' to restore as a Volume.\n\nWarning :  Volume Restore will format the destination (target) volume before restoring the data. All existing data will be over-written with the data in the backup file.\nNote : Minimum free space required for restore is " + lblBytesSelected.Text.ToString();
            sVHDTitle = "Full Image Backup - Restore to VHD file?";
          }

          if(DialogResult.Yes == MessageBox.Show(sVHDMsg,sVHDTitle,MessageBoxButtons.YesNo,MessageBoxIcon.Question))
          {
            // Without a redirect, a VHD target folder must be chosen here. Cancelling abandons the
            // restore.
            if(strRedirect=="" || strRedirect==null)
            {
              Manager.WriteLog("VHD Backup: strRedirect=Null",0);
              if(DialogResult.OK == fldrRestore.ShowDialog())
              {
                Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                Manager.RestoreLocation = fldrRestore.SelectedPath;
                Manager.IsVhdRestore = true;
              }
              else
              {
                return;
              }
            }
            else
            {
              Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
              Manager.RestoreLocation = fldrRestore.SelectedPath;
              Manager.IsVhdRestore = true;
            }

            if(Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null)
            {
              Manager.IsVhdRestore = true;
            }
          }
          else
          {
            // A volume restore takes one volume at a time. More than one selected file aborts. If
            // the label text is not a number, the conversion throws, the catch swallows it, and
            // the check is skipped.
            int iFilesSelected=0;
            try
            {
              if(string.IsNullOrEmpty(lblFilesSelected.Text.ToString()))
              {
                iFilesSelected=0;
              }
              else
              {
                iFilesSelected=Convert.ToInt32(lblFilesSelected.Text.ToString());
              }

              if(iFilesSelected>1)
              {
                if(bLoadCustom)
                {
                  MessageBox.Show(GetIniFileString(langfile,"restore","VHDMessage7","You cannot restore multiple volume at the same time."),"Full Image Backup - " + GetIniFileString(langfile,"restore","Restore","Restore"),MessageBoxButtons.OK,MessageBoxIcon.Asterisk);
                }
                else
                {
                  MessageBox.Show("You cannot restore multiple volume at the same time.","Full Image Backup - Restore",MessageBoxButtons.OK,MessageBoxIcon.Asterisk);
                }
                return;
              }
            }
            catch (Exception)
            {
            }

            // Declining the redirect leaves both locations empty, which means the original volume.
            if(strRedirect=="" || strRedirect==null)
            {
              if(bLoadCustom)
              {
                sMsg = GetIniFileString(langfile,"restore","VHDMessage8","Warning, your program is set to restore files to their original location.") + "\n" + GetIniFileString(langfile,"restore","VHDMessage9","Do you wish to redirect the restore to another location?");
                sMsgTitle = GetIniFileString(langfile,"restore","Redirect","Redirect") + " " + GetIniFileString(langfile,"restore","Restore","Restore");
              }
              else
              {
                sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                sMsgTitle = "Redirect Restore";
              }

              if(DialogResult.Yes == MessageBox.Show(sMsg,sMsgTitle,MessageBoxButtons.YesNo,MessageBoxIcon.Question))
              {
                Manager.WriteLog("BMR Restore: Restore to Redirected Volume",0);
                if(DialogResult.OK == fldrRestore.ShowDialog())
                {
                  Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                  Manager.RestoreLocation = fldrRestore.SelectedPath;
                  Manager.IsVhdRestore = false;
                }
                else
                {
                  return;
                }
              }
              else
              {
                Manager.BmrRestoreLocation = "";
                Manager.RestoreLocation = "";
                Manager.IsVhdRestore = false;
              }
            }
            else
            {
              // An existing redirect is used as the volume target without asking again.
              Manager.BmrRestoreLocation = strRedirect;
              Manager.RestoreLocation = strRedirect;
              Manager.IsVhdRestore = false;
            }

            // Only the root of the target is shown in the format prompt. For example, "E:\Restore"
            // gives "E:\". An empty location asks about the original volume instead.
            string sTargetRoot="";
            if(string.IsNullOrEmpty(Manager.RestoreLocation))
            {
              sTargetRoot = "";
            }
            else
            {
              sTargetRoot = Path.GetPathRoot(Manager.RestoreLocation);
            }

            sFormatMsg = string.Empty;
            if(sTargetRoot == "")
            {
              if(bLoadCustom)
              {
                sFormatMsg = GetIniFileString(langfile,"restore","VHDMessage10","Would you like to format the Orginal volume?");
              }
              else
              {
                sFormatMsg = "Would you like to format the Orginal volume?";
              }
            }
            else if(bLoadCustom)
            {
              sFormatMsg = GetIniFileString(langfile,"restore","VHDMessage11","Would you like to format the target volume \"") + sTargetRoot + "\"?";
            }
            else
            {
              sFormatMsg = "Would you like to format the target volume \"" + sTargetRoot + "\"?";
            }

            if(bLoadCustom)
            {
              sFormatTitle = GetIniFileString(langfile,"restore","FormatConfirmation","Format Confirmation");
            }
            else
            {
              sFormatTitle = "Format Confirmation";
            }

            // Answering No to formatting abandons the restore.
            if(DialogResult.No == MessageBox.Show(sFormatMsg,sFormatTitle,MessageBoxButtons.YesNo,MessageBoxIcon.Question))
            {
              return;
            }
            Manager.IsVhdRestore = false;
          }
        }
        else if(strRedirect == "")
        {
          if(bLoadCustom)
          {
            sMsg = GetIniFileString(langfile,"restore","sMsg","Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?");
            sMsgTitle = GetIniFileString(langfile,"restore","sMsgTitle","Redirect Restore");
          }
          else
          {
            sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
            sMsgTitle = "Redirect Restore";
          }

          // With the permission-file option checked, the restore goes to the original location
          // without asking.
          if(!chkRestorePermissionFile.Checked)
          {
            DialogResult dResult = MessageBox.Show(sMsg,sMsgTitle,MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question);
            if(DialogResult.Yes == dResult)
            {
              if(DialogResult.OK == fldrRestore.ShowDialog())
              {
                strRedirect = fldrRestore.SelectedPath;
                Manager.strVMBackupPath = strRedirect;
                Manager.sDPathNew = strRedirect;
                RegistryKey rk=RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,"");
                RegistryKey key = rk.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                try
                {
                  key.SetValue("RestoreFolder",strRedirect);
                }
                catch (Exception)
                {
                }

                if (strRedirect=="")
                {
                  if(bLoadCustom)
                  {
                    lblRedirect.Text = GetIniFileString(langfile,"restore","lblRedirect","Restore to: Original Location");
                  }
                  else
                  {
                    lblRedirect.Text = "Restore to: Original Location";
                  }
                }
                else if(strRedirect.Length> 40)
                {
                  if(bLoadCustom)
                  {
                    lblRedirect.Text = GetIniFileString(langfile,"restore","RestoreTo","Restore to: ") + strRedirect.Substring(0,19) + "...";
                    lblRedirect.ToolTipText = strRedirect;
                    txtRedirectLocation.Text = strRedirect.Substring(0,29) + "...";
                  }
                  else
                  {
                    lblRedirect.Text = "Restore to: " + strRedirect.Substring(0,19) + "...";
                    lblRedirect.ToolTipText = strRedirect;
                    txtRedirectLocation.Text = strRedirect.Substring(0,29) + "...";
                  }
                }
                else
                {
                  if(bLoadCustom)
                  {
                    lblRedirect.Text = GetIniFileString(langfile,"restore","RestoreTo","Restore to: ") + strRedirect;
                  }
                  else
                  {
                    lblRedirect.Text = "Restore to: " + strRedirect;
                  }
                  txtRedirectLocation.Text = strRedirect;
                }
              }
              else
              {
                return;
              }
            }
            else if(DialogResult.Cancel == dResult)
            {
              return;
            }
          }
        }

        //Plugin files are always restored to their original location
        if(!sVM && !sHV && strRedirect != "" && strRedirect != null && intPluginFiles > 0 && !bBMRItemSelected)
        {
          if(DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location. Do you wish to continue?.","Plugin Restore",MessageBoxButtons.YesNo,MessageBoxIcon.Question))
          {
            return;
          }
        }
        
        //Display Messagebox to Restore to PST for the Exchange 2010 Backup
       bool bExch=false;
       string strExch="";

       // The checks run 2010, then 2013, then 2016, and the first match wins. strExch is used only
       // in the message text.
       if(isExch2010())
        {
          bExch=true;
          strExch="2010";
        }
        else if(isExch2013())
        {
          bExch=true;
          strExch="2013";
        }
        else if(isExch2016())
        {
          bExch=true;
          strExch="2016";
        }

        Manager.WriteLog("bExchItemSelected - " + bExchItemSelected.ToString());
        Manager.WriteLog("bExch - " + bExch.ToString());
        Manager.WriteLog("strExch - " + strExch.ToString());

        // The PST choice is offered only when an Exchange item is checked and a supported Exchange
        // version is detected. Otherwise bExch2010Redirect keeps its previous value.
        if(bExchItemSelected)
        {
          if(bExch)
          {
			
            string sMsgEx="Exchange Server "+strExch+" data can be restored to PST file format, instead of restoring back to Exchange Server.\nSelect 'Yes' to restore selected mailboxes to PST format?\nSelect 'No' to restore to Exchange Server";
            string sMsgTitleEx="Restore to PST file?";
            if(DialogResult.Yes==MessageBox.Show(sMsgEx,sMsgTitleEx,MessageBoxButtons.YesNo,MessageBoxIcon.Question))
            {
              // Without a redirect, the PST folder is asked for here. With one, the PST files go
              // to the redirect folder.
              if(strRedirect=="" || strRedirect==null)
              {
                  if(DialogResult.OK == fldrRestore.ShowDialog())
                  {
                      Exch2010RedirectLocation = fldrRestore.SelectedPath;
                  }
                  else
                  {
                      return;
                  }
              }
              else
              {
                Exch2010RedirectLocation=strRedirect;
              }

              if (Exch2010RedirectLocation!="" || Exch2010RedirectLocation!=null)
              {                                
                Manager.WriteLog("Exchange Redirect Location: " + Exch2010RedirectLocation, 0);
                bExch2010Redirect=true;
              }
              else
              {
                bExch2010Redirect=false;
              }
            }
            else
            {
              bExch2010Redirect=false;
            }             
          }
        }

        // Listeners are told the restore has started before the controls are locked.
        OnRestoreStarted(e);	
        if(cRestoreList.Count>0)
        {
          // The retry count is copied onto the list here, so changes made after this point do not
          // reach this run.
          cRestoreList.DownloadRetryCount = intDownloadRetryCount;

          bContinue=true;
          if(bContinue)
          {
            InitializeProgress();
            // Exchange errors are tracked per run, so the flag is cleared before each start.
            hasExchangeRestoreErrors=false;

            // The restore and list buttons and the other controls are disabled while tmrRestore
            // drives the restore. This keeps a second click from starting another run.
            btnRestore.Enabled=false;
            btnList.Enabled=false;
            EnableControls(false);

            tmrRestore.Enabled = true;
          }
        }
      }

    }
    #endregion
    private void tvwSelection_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
    {

    }

    /// <summary>
    /// Adds or removes the checked node's entries in cRestoreList and refreshes the file and byte
    /// counts. It then cascades the check to child and parent nodes.
    /// </summary>
    private void tvwSelection_AfterCheck(object sender, System.Windows.Forms.TreeViewEventArgs e)
    {
      int intImageIndex=0;
      Cursor tCursor=this.Cursor;
      this.Cursor=Cursors.WaitCursor;
      string sFileCount="0";
      var j = 0;

      #region Customized Languages
      string sFilename="";

      #endregion

      intImageIndex=e.Node.ImageIndex;

      // Image indexes 6 to 11 mark group nodes whose Tag is a colRestore. Every other node carries
      // a single cRestore.
      if (intImageIndex>=6 && intImageIndex<12)
      {
        cColRest=(colRestore)e.Node.Tag;
        if(cColRest!=null)
        {
          for(j=0;j<cColRest.Count;j++)
          {
            cRest=cColRest.EntryByIndex(j);
            if(cRest.FileName!=null)
            {
              {
                string Filename=cRest.FileName;
                // Only entries with RealRestore set are added or removed. Others are only carried
                // by the node.
                if(cRest.RealRestore==true)
                {
                  if(e.Node.Checked)
                  {
                    if(cRest.FileName!=null)
                    {
                      cRestoreList.Add(cRest);
                      // In the group branch these flags are only set. Unchecking a group here does
                      // not clear them.
                      if(cRest.PlugIn=="Exchange Server")
                        bExchItemSelected=true;
					  if(cRest.PlugIn=="Full Image Backup")
                        bBMRItemSelected=true;
                      sFileCount=cRestoreList.FileCount.ToString();
                      AddStatus("Updating File Selection (" + sFileCount + " Files)");
                      lblFilesSelected.Text=sFileCount;
                      lblBytesSelected.Text=Manager.FileSize(cRestoreList.RestoreSize);
                      fCheckArgs.SetSelection(cRest.RcdID,true);
                      OnChecked(fCheckArgs);
                    }
                  }
                  else
                  {
                    if(cRest.FileName!=null)
                    {
                      cRestoreList.Remove(cRest);
                      sFileCount=cRestoreList.FileCount.ToString();

                      if(bLoadCustom)
                      {
                        sMsg1   =  GetIniFileString(langfile,"restore","Msg8","Updating File Selection (");
                        sMsg2 =    " " + GetIniFileString(langfile,"restore","Msg7"," Files)");
                      }else
                      {
                        sMsg1   =    "Updating File Selection (";
                        sMsg2 =    " Files)";
                      }
                      AddStatus (sMsg1 + sFileCount + sMsg2);
                      lblFilesSelected.Text=sFileCount;
                      lblBytesSelected.Text=Manager.FileSize(cRestoreList.RestoreSize);
                      fCheckArgs.SetSelection(cRest.RcdID,false);
                      OnChecked(fCheckArgs);

                    }
                  }
                }
              }
            }
          }
        }
      }
      else
      {
        // Single entries also run the SharePoint, plugin counting, VM/Hyper-V and permission-file
        // handling. The group branch above skips all of these.
        cRest=(cRestore)e.Node.Tag;
        
        if(cRest.FileName!=null)
        {
          string Filename=cRest.FileName;
          if(cRest.RealRestore==true)
          {
            if(e.Node.Checked)
            {
              if(cRest.FileName!=null)
              {
                if(cRest.PlugIn == "SharePoint")
                {
                    // A SharePoint restore needs the StsAdm tool. If the chosen folder has no
                    // StsAdm.exe, StsAdmTool keeps its previous value. If that value is empty, the
                    // node is unchecked below.
                    if(!Manager.isSharePointInstalled())
                  {

                      MessageBox.Show("SharePoint has to be installed on the local machine for this restore to work, Please click on ok and select the folder that has the StsAdm tool","SharePoint",MessageBoxButtons.OK,MessageBoxIcon.Hand);
                      fldrRestore.ShowDialog();
                      string sPath = fldrRestore.SelectedPath;
                      if (File.Exists(Manager.AppendBS(sPath) + "StsAdm.exe"))
                      {
                        Manager.StsAdmTool = Manager.AppendBS(sPath) + "StsAdm.exe";
                      }
                      else
                      {
                        MessageBox.Show("Selected Folder doesn't have the StsAdm tool","SharePoint",MessageBoxButtons.OK,MessageBoxIcon.Hand);
                      }
                  }

                  if(Manager.StsAdmTool != null && Manager.StsAdmTool != "")
                  {
                    string sPath = Path.GetDirectoryName(cRest.FileName);
                    string sMenuItem = Manager.GetUpOneFolderLevel(sPath);
                    
                    // Items under a "Site Collections" folder are counted as plugin files without
                    // the overwrite prompt.
                    if(sMenuItem == "Site Collections" )
                    {
                      intPluginFiles = intPluginFiles + 1;
                    }
                    else
                    {
                      DialogResult sResult;
                      sResult  = MessageBox.Show("Do you wish to restore the contents and settings of SharePoint to their original location? \r\n Select Yes to Overwrite. \r\n Select No to restore the contents and settings to a new server.","SharePoint Restore - Overwrite or New" ,MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question);

                      // No opens the new-server dialog. Cancelling that dialog, or choosing Cancel
                      // here, unchecks the node and returns before the child and parent cascade.
                      if(sResult == DialogResult.No)
                      {

                        SpRedirectRestore spRestore = new SpRedirectRestore();
                        spRestore.ShowDialog();
                        if(spRestore.bCancalled)
                        {
                          Manager.SPNewRestore = false;
                          // Setting Checked raises AfterCheck again for this node.
                          e.Node.Checked = false;
                          this.Cursor = tCursor;
                          return;
                        }
                        else
                        {
                          intPluginFiles = intPluginFiles + 1;
                        }
                      }
                      else
                      {
                        if(sResult == DialogResult.Cancel)
                        {
                          Manager.SPNewRestore = false;
                          e.Node.Checked = false;
                          this.Cursor = tCursor;
                          return;
                        }
                        else
                        {
                          Manager.SPNewRestore = false;
                          intPluginFiles = intPluginFiles + 1;
                        }
                      }
                    }
                  }
                  else
                  {
                    e.Node.Checked = false;
                    this.Cursor = tCursor;
                    return;
                  }
                }
                else if(cRest.PlugIn != null && cRest.PlugIn != "")
                {
                  intPluginFiles = intPluginFiles + 1;
                }

                if(cRest.PlugIn.ToUpper() == "FULL IMAGE BACKUP")
                {
                  bBMRItemSelected = true;
                }
                
                // sVM and sHV stay set once any VM or Hyper-V item is checked. They suppress the
                // plugin location warning in btnRestore_Click.
                if(cRest.PatchName == "VMBackup")
                {
                  sVM = true;
                }
                else if(cRest.PatchName == "Hyperv")
                {
                  sHV = true;
                }

                cRestoreList.Add(cRest);
                sFileCount=cRestoreList.FileCount.ToString();
                //******************NTFS and Permissions Code*******************
                if(cTmpColRest != null && cTmpColRest.Count > 0)
                {
                  string sPath = "";
                  for(int sNTFSCount = 0; sNTFSCount < cTmpColRest.Count; sNTFSCount++)
                  {
                    Manager.WriteLog("Count after check3 - " + cTmpColRest.Count,3);
                    cNTFSRest = cTmpColRest.EntryByIndex(sNTFSCount);
                    sFilename = cNTFSRest.FileName;
                    Manager.WriteLog("sTemp - " + sFilename, 7);
                    sFilename = sFilename.Substring(sFilename.LastIndexOf("p@") + 2);
                    sFilename = sFilename.Replace("_","\\");
                    sFilename = sFilename.Replace("@",":");
                    sFilename = sFilename.Replace(".txt","");
                    sPath = cRest.FileName;
                    Manager.WriteLog("sTest => " + sPath, 7);
                    sPath = sPath.Substring(0,sPath.LastIndexOf("\\"));
                    if(sPath == sFilename)
                    {
                      // With chkShowPermission unchecked, the permission file must also share the
                      // selected file's SubFolder.
                      if(!chkShowPermission.Checked)
                      {
                        if(cRest.SubFolder == cNTFSRest.SubFolder)
                        {
                          cRestoreList.Add(cNTFSRest);
                          Manager.WriteLog("File included - " + cNTFSRest.FileName + "-" + cNTFSRest.DateStamp, 3);
                          cTmpColRest.Remove(cNTFSRest);
                          // The index steps back after the removal, so the same index is read
                          // again on the next pass.
                          sNTFSCount--;
                        }
                      }
                      else
                      {
                        cRestoreList.Add(cNTFSRest);
                        Manager.WriteLog("File included - " + cNTFSRest.FileName + "-" + cNTFSRest.DateStamp, 3);
                        cTmpColRest.Remove(cNTFSRest);
                        sNTFSCount--;
                      }
                    }
                  }
                }
                //**************************************************************
                
                if(bLoadCustom)
                {
                  sMsg1   =  GetIniFileString(langfile,"restore","Msg8","Updating File Selection (");
                  sMsg2 =    " " + GetIniFileString(langfile,"restore","Msg7"," Files)");
                }else
                {
                  sMsg1   =    "Updating File Selection (";
                  sMsg2 =    " Files)";
                }
                AddStatus(sMsg1 + sFileCount + sMsg2);
                lblFilesSelected.Text=sFileCount;
                lblBytesSelected.Text=Manager.FileSize(cRestoreList.RestoreSize);
                fCheckArgs.SetSelection(cRest.RcdID,true);
                OnChecked(fCheckArgs);
              }
            }
            else
            {
              if(cRest.FileName!=null)
              {
                cRestoreList.Remove(cRest);
                sFileCount=cRestoreList.FileCount.ToString();
                if(bLoadCustom)
                {
                  sMsg1   =  GetIniFileString(langfile,"restore","Msg8","Updating File Selection (");
                  sMsg2 =    " " + GetIniFileString(langfile,"restore","Msg7"," Files)");
                }else
                {
                  sMsg1   =    "Updating File Selection (";
                  sMsg2 =    " Files)";
                }
                AddStatus(sMsg1 + sFileCount + sMsg2);
                lblFilesSelected.Text=sFileCount;
                lblBytesSelected.Text=Manager.FileSize(cRestoreList.RestoreSize);
                AddStatus (sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                // This mirrors the increment made when a plugin item is checked, so intPluginFiles
                // tracks the checked plugin items.
                if(cRest.PlugIn != null && cRest.PlugIn != "")
                  intPluginFiles = intPluginFiles - 1;

                fCheckArgs.SetSelection(cRest.RcdID,false);
                OnChecked(fCheckArgs);
              }
            }
          }
        }
      }
      // process child nodes
      if (bLoading==false)
      {
        bLoading=true;
        if (e.Node.Checked)
        {
          CheckChildren(e.Node);
          CheckParent(e.Node);
        }
        else
        {
          CheckChildren(e.Node);
          CheckParent(e.Node);
        }
        bLoading=false;
      }
      this.Cursor=tCursor;
          if(bLoadCustom)
          {
            sMsg1   =  GetIniFileString(langfile,"restore","Msg6","File Selection Complete (");
            sMsg2 =    " " + GetIniFileString(langfile,"restore","Msg7"," Files)");
          }else
          {
            sMsg1   =    "File Selection Complete (";
            sMsg2 =    " Files)";
          }
          AddStatus (sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
    }

    #region BrowserTreeview Initialization events
    //Does initial updates of Listview, etc
    private void btnAdd_Click(object sender, System.EventArgs e)
    {
        // Returns the screen to its defaults for a new selection. The tree, the restore list, the
        // counters and both progress lists are cleared, and the first set, location and date are
        // selected.
        EnableControls(true);
        tvwSelection.Nodes.Clear();
        cRestoreList.Clear();
        lblFilesSelected.Text="";
        lblBytesSelected.Text="";
        txtSearchString.Text="*.*";
        cmbBackupset.SelectedIndex=0;
        cmbBackupLocation.SelectedIndex=0;
        cmbDate.SelectedIndex=0;
        chkLatest.Checked=true;
        chkRestoreAll.Checked=false;
        chkRestorePermissionFile.Checked=false;
        chkShowPermission.Checked=false;
        lblStatus.Text="";
        ClearMarkedFiles();
        Manager.ResumeRestore = false;
        EProgressGLList.Items.Clear();
        RProgressGLList.Items.Clear();

    }

    private void btnCancel_Click(object sender, System.EventArgs e)
    {
        // This only raises the shared cancel flag. Nothing is stopped directly here.
        Manager.ProcessCancelled=true;
    }
    #endregion

    private void lblRedirect_Click(object sender, System.EventArgs e)
    {

    }

    private void lblRedirectAction_Click(object sender, System.EventArgs e)
    {

    }

    private void ProgressGLList_Click(object sender, System.EventArgs e)
    {

    }

    #region For Restore Redirection
    //For Restore Redirection
    private void btnChange_Click(object sender, System.EventArgs e)
    {
      // The redirect folder is changed outside the restore button flow, through
      // UpdateRestoreLocation.
      this.UpdateRestoreLocation();
    }
    #endregion
  }
}

/*
 * Keeps the shared restore list cRestoreList, the file count and size labels, the status line and
 * the checked event in step when a node of the selection tree is ticked or unticked. Nodes with
 * image index 6 to 11 carry a collection of restore entries, and each entry is added or removed in
 * turn. Other tagged nodes carry a single entry, which may first go through SharePoint prompts and
 * may pull matching permission entries out of cTmpColRest. The tick is then spread to child and
 * parent nodes unless bLoading is set, and a completion status is posted last.
 */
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
    private void tvwSelection_AfterCheck(object sender, System.Windows.Forms.TreeViewEventArgs e)
    {
      int intImageIndex=0;
      // The caller's cursor is saved so that every early return below, and the normal end, can put
      // it back after the wait cursor.
      Cursor tCursor=this.Cursor;
      this.Cursor=Cursors.WaitCursor;
      string sFileCount="0";
      var j = 0;

      #region Customized Languages
      string sFilename="";

      #endregion

      intImageIndex=e.Node.ImageIndex;

      // Only this image range marks nodes whose Tag is a colRestore, which the cast below relies
      // on; a tagged node outside it is cast to a single cRestore instead.
      if (intImageIndex>=6 && intImageIndex<12)
      {
        cColRest=(colRestore)e.Node.Tag;
        if(cColRest!=null)
        {
          // cRest and cColRest are shared fields, so after this loop cRest holds the last entry of
          // the collection.
          for(j=0;j<cColRest.Count;j++)
          {
            cRest=cColRest.EntryByIndex(j);
            if(cRest.FileName!=null)
            {
              {
                string Filename=cRest.FileName;
                // Entries with RealRestore false are skipped both when ticking and unticking, so
                // they never reach the list or the checked event.
                if(cRest.RealRestore==true)
                {
                  if(e.Node.Checked)
                  {
                    if(cRest.FileName!=null)
                    {
                      // This collection path leaves intPluginFiles unchanged, and its status text
                      // is always the built-in one, whatever bLoadCustom says.
                      cRestoreList.Add(cRest);
                      if(cRest.PlugIn=="Exchange Server")
                        bExchItemSelected=true;
					  if(cRest.PlugIn=="Full Image Backup")
                        bBMRItemSelected=true;
                      // The count is read after Add, so a list holding 4 files that gains one more
                      // shows 5.
                      sFileCount=cRestoreList.FileCount.ToString();
                      AddStatus("Updating File Selection (" + sFileCount + " Files)");
                      lblFilesSelected.Text=sFileCount;
                      lblBytesSelected.Text=Manager.FileSize(cRestoreList.RestoreSize);
                      // fCheckArgs is reused, and OnChecked is raised once for each entry, not
                      // once for the node.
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
                        // The language file's restore section supplies the text when bLoadCustom
                        // is set, and the literals passed in serve as defaults; a space is put in
                        // front of the Msg7 text.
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
      else if (e.Node.Tag == null)
      {
        // The Search button's tree of the catalogue's folders (Bind_Treeview) carries no restore entries: its tick
        // is the catalogue's (tvwSelectionAfterCheck), which marks the folder's files and lists them in the grid.
        this.Cursor=tCursor;
        tvwSelectionAfterCheck(sender, e);
        return;
      }
      else
      {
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
                    // Without a local SharePoint install, the user must pick the folder holding
                    // StsAdm.exe. Manager.StsAdmTool is set only if that file exists there, so a
                    // wrong folder leaves it as it was.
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

                  // With no tool path, the tick is undone and the method returns before anything
                  // is added. Setting Checked raises AfterCheck again for this node, which then
                  // runs the untick path.
                  if(Manager.StsAdmTool != null && Manager.StsAdmTool != "")
                  {
                    string sPath = Path.GetDirectoryName(cRest.FileName);
                    // An entry whose folder sits one level below Site Collections is counted
                    // without asking where to restore it.
                    string sMenuItem = Manager.GetUpOneFolderLevel(sPath);
                    
                    if(sMenuItem == "Site Collections" )
                    {
                      intPluginFiles = intPluginFiles + 1;
                    }
                    else
                    {
                      DialogResult sResult;
                      // Yes keeps the original location, with SPNewRestore false. No opens the
                      // redirect dialog. Cancel undoes the tick.
                      sResult  = MessageBox.Show("Do you wish to restore the contents and settings of SharePoint to their original location? \r\n Select Yes to Overwrite. \r\n Select No to restore the contents and settings to a new server.","SharePoint Restore - Overwrite or New" ,MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question);

                      if(sResult == DialogResult.No)
                      {

                        SpRedirectRestore spRestore = new SpRedirectRestore();
                        spRestore.ShowDialog();
                        // A cancelled redirect dialog ends like Cancel: the node is unticked and
                        // the cursor restored before returning. When it is not cancelled,
                        // SPNewRestore is left to whatever the dialog did.
                        if(spRestore.bCancalled)
                        {
                          Manager.SPNewRestore = false;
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
                  // intPluginFiles counts ticked entries that name a plugin; the untick path below
                  // takes one off again.
                  intPluginFiles = intPluginFiles + 1;
                }

                // The case is ignored here, unlike the exact match used in the collection path.
                if(cRest.PlugIn != null && cRest.PlugIn.ToUpper() == "FULL IMAGE BACKUP")
                {
                  bBMRItemSelected = true;
                }
                
                // bVM and bHV stay set once any VM or Hyper-V item is checked. They suppress the
                // plugin location warning in btnRestore_Click.
                if(cRest.PatchName == "VMBackup")
                {
                  bVM = true;
                }
                else if(cRest.PatchName == "Hyperv")
                {
                  bHV = true;
                }

                // The entry is added only after all prompts, so a refused or cancelled SharePoint
                // choice never reaches the list.
                cRestoreList.Add(cRest);
                sFileCount=cRestoreList.FileCount.ToString();
                //******************NTFS and Permissions Code*******************
                if(cTmpColRest != null && cTmpColRest.Count > 0)
                {
                  string sPath = "";
                  // When a permission entry is moved into the list, it is removed from cTmpColRest
                  // and the index steps back. Without that, the entry that shifts into this slot
                  // would be skipped.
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
                    // Strips the file name from the restore entry, so "C:\Data\Docs\a.doc" gives
                    // "C:\Data\Docs", ready to compare with the decoded path. FileName must
                    // contain a backslash, or Substring throws.
                    sPath = sPath.Substring(0,sPath.LastIndexOf("\\"));
                    if(sPath == sFilename)
                    {
                      // With chkShowPermission unticked, a matching path is not enough and
                      // SubFolder must also match. With it ticked, the path alone decides.
                      if(!chkShowPermission.Checked)
                      {
                        if(cRest.SubFolder == cNTFSRest.SubFolder)
                        {
                          cRestoreList.Add(cNTFSRest);
                          Manager.WriteLog("File included - " + cNTFSRest.FileName + "-" + cNTFSRest.DateStamp, 3);
                          cTmpColRest.Remove(cNTFSRest);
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
                // sFileCount was read before the permission entries were added, so the status and
                // file label leave them out, while the size label below is computed after them.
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
                // Unticking removes only this node's entry from the list.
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
                // Posts the same status a second time, with the count read afresh.
                AddStatus (sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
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
      // The cursor is restored before the final status message.
      this.Cursor=tCursor;
          if(bLoadCustom)
          {
            // Msg6 gives the completion text, while Msg7 is shared with the updating messages
            // above.
            sMsg1   =  GetIniFileString(langfile,"restore","Msg6","File Selection Complete (");
            sMsg2 =    " " + GetIniFileString(langfile,"restore","Msg7"," Files)");
          }else
          {
            sMsg1   =    "File Selection Complete (";
            sMsg2 =    " Files)";
          }
          AddStatus (sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
    }

  }
}

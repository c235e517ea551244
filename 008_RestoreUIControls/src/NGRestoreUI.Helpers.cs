using System;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Windows.Forms;

namespace Restore.UIControls
{
    // The methods that NGRestoreUI's pieces call and none of them holds. NGRestoreUI has no host, so these only let its
    // pieces compile: each hands on to the helper that does its work where one can be reached from here, and the others
    // do nothing (RestoreUIControl's namesakes work on that control's own connection and state).
    public partial class NGRestoreUI : UserControl
    {
        public string AppendBS(string strA) => Manager.AppendBS(strA);
        public string FileNameOnly(string sIn) => Manager.FileNameOnly(sIn);
        public string StringDecrypt(string sIn) => Manager.StringDecrypt(sIn);
        public string DecryptString(string sIn) => new DESBytes.clsDESBytesClass().DecryptBYTES(ref sIn);
        private string GetIniFileString(string iniFile, string category, string key, string defaultValue) => RestoreUIControl.GetIniFileString(iniFile, category, key, defaultValue);
        private string getcultureText(string iniFile, string category, string key, string defaultValue) => GetIniFileString(iniFile, category, key, defaultValue);
        private SqlDataReader get_Data_SQL() => RestoreQuery_SQL(lngSetID, chkLatest.Checked, "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc);
        private OleDbDataReader get_Data_MDB() => RestoreQuery(lngSetID, chkLatest.Checked, "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc);
        private void UpdateProgressItem(cRestore cRest) => UpdateProgressItems(cRest);
        private void RemoveExchangeItem(string sItem) => cRestoreList.RemoveExchangeItem(sItem);
        private void DoNothingCallBack(IAsyncResult ar) { }
        private void DeleteQuery(string sQuery) { }
        private void CheckViewExists(string sQuery, string sViewname) { }
        private void Reset_Marked_Files() { }
        private void ClearMarkedFiles() { }
        private void Update_View_FullCatalog_SQL() { }
        private void Visible_Progress() { }
        private void Update_Progress() { }
        private void update_Counters_For_ForceResume() { }
        private void Start_ENH_Batch(string sFilters, int iBatchSize, EventArgs e) { }
        private void DeleteOldPermissionFiles() { }
        private void RestorePermissionFiles() { }
    }
}

using System.Collections;

namespace Restore.UIControls
{
    // What NGRestoreUI calls on the restore list beyond what RestoreUIControl calls. NGRestoreUI has no host, so these
    // only let its pieces compile.
    public partial class colRestore
    {
        public ArrayList GetList
        {
            get { lock (sync) return new ArrayList(items); }
        }

        public void UpdateLocations(string sSubFolder, string sStoreName, string sBackupLoc) => UpdateLocations(sSubFolder, sStoreName);

        public void UpdateAllExchItems(string sMessage, int iStatus) { }

        public void RemoveAllExchangeItems()
        {
            lock (sync) exchangeList.Clear();
        }
    }
}

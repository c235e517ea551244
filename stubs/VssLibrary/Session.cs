// Stand-in for VssLibrary.Session, the maker's Volume Shadow Copy library (a host: Windows VSS and its writers
// are not here). There are no VSS writers, so a writer check and a writer restore fail with that reason; the
// open-file "snapshot" copies each named file into the snapshot folder as it is now.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace VssLibrary
{
    public class Session
    {
        private readonly List<string> restoreList = new List<string>();
        private string sessionError = "";
        private volatile bool running;
        private volatile bool cancel;
        private Thread worker;

        public bool isBackupRunning { get { return running; } }
        public bool BackupSuccess { get; private set; }

        public string GetSessionError()
        {
            return sessionError;
        }

        public bool Checkavailability(string strWriterId)
        {
            sessionError = "VSS writer " + strWriterId + " is not installed on this machine.";
            return false;
        }

        public void AddtoRestoreList(string sFolder, string sBackupType, bool bHasMoreRestore, bool bComponentMode)
        {
            restoreList.Add(sFolder);
        }

        public bool PerformRestore(string sComponentID, string[] arrIncludeFiles)
        {
            sessionError = "VSS writer component " + sComponentID + " is not installed on this machine; "
                + restoreList.Count + " folder(s) not restored.";
            restoreList.Clear();
            return false;
        }

        // Copies each file into sSnapshotFolder as <n><file name>, n counting from 1 in the order given.
        public void PerformVSSVolumeBackup(string sSnapshotFolder, string sBackupType, string sTempFolder, string[] arrFiles, string sComponent)
        {
            cancel = false;
            BackupSuccess = false;
            running = true;
            worker = new Thread(() =>
            {
                bool ok = true;
                try
                {
                    int n = 0;
                    foreach (string file in arrFiles ?? new string[0])
                    {
                        if (cancel) { ok = false; break; }
                        if (string.IsNullOrEmpty(file)) continue;
                        n++;
                        try
                        {
                            File.Copy(file, Path.Combine(sSnapshotFolder, n + Path.GetFileName(file)), true);
                        }
                        catch (Exception ex)
                        {
                            ok = false;
                            sessionError = file + ": " + ex.Message;
                        }
                    }
                }
                finally
                {
                    BackupSuccess = ok;
                    running = false;
                }
            });
            worker.IsBackground = true;
            worker.Start();
        }

        public void CancelBackup()
        {
            cancel = true;
        }
    }
}

/*
 * Refreshes the restore control's two progress lists. Each row in ProgressGLList carries a
 * cRestore in its Tag, which drives that row's update and decides whether the row is dropped once
 * finished. RProgressGLList holds a "Files" row and a "Bytes" row with totals taken from
 * cRestoreList, and both rows are created on the first call that finds the list empty. Nothing is
 * done when bSilentInterface is set.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using GlacialComponents.Controls;
using Xceed.FileSystem;
using Xceed.Zip;
namespace Restore.UIControls {
    public partial class RestoreUIControl : UserControl {
        private void UpdateAllItems() {
            if (!bSilentInterface) {
                GLItem GLItemItem = null;
                cRestore cRest;
                System.Collections.ArrayList aList = new System.Collections.ArrayList();
                // bUpdateAllItemRunning stops a call that arrives while an update is in progress
                // from running a second pass; it is cleared again at the end of this block.
                if (!bUpdateAllItemRunning) {
                    bUpdateAllItemRunning = true;
                    GLItemCollection FileProgressItems = ProgressGLList.Items;
                    System.Collections.IEnumerator collectionEnumerator1 = FileProgressItems.GetEnumerator();
                    // MoveNext tests whether the list has any rows, and Reset rewinds the
                    // enumerator so the loop below still visits the first row.
                    if ((collectionEnumerator1.MoveNext())) {
                        collectionEnumerator1.Reset();
                        while (collectionEnumerator1.MoveNext()) {
                            GLItemItem = (GLItem)(collectionEnumerator1.Current);
                            cRest = (cRestore)GLItemItem.Tag;
                            UpdateProgressItem(cRest, GLItemItem);
                            // Any status of 4 or above ends the row's life, but only status
                            // exactly 4 is passed to MarkFileRestored; for example, a status of 5
                            // is removed without being marked.
                            if (cRest.Status >= 4) {
                                if (cRest.Status == 4) {
                                    MarkFileRestored(cRest.RcdID);
                                }
                                // Rows are gathered here and removed after the loop, so the
                                // collection is not changed while it is being enumerated.
                                aList.Add(GLItemItem);
                            }
                        }
                    }
                    if (aList.Count > 0) {
                        foreach (GLItem di in aList) {
                            ProgressGLList.Items.Remove(di);
                        }
                    }
                    FileProgressItems = RProgressGLList.Items;
                    System.Collections.IEnumerator collectionEnumerator2 = FileProgressItems.GetEnumerator();
                    if ((collectionEnumerator2.MoveNext())) {
                        collectionEnumerator2.Reset();
                        while (collectionEnumerator2.MoveNext()) {
                            GLItemItem = (GLItem)(collectionEnumerator2.Current);
                            // Summary rows are found by their label text; columns 1 to 3 hold the
                            // total, the done count and the error or not-restored figure.
                            if (GLItemItem.Text == "Files") {
                                GLItemItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                                GLItemItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                                GLItemItem.SubItems[3].Text = cRestoreList.RestoreErrorCount.ToString();
                            } else if (GLItemItem.Text == "Bytes") {
                                GLItemItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                                GLItemItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                                GLItemItem.SubItems[3].Text = Manager.FileSize(cRestoreList.NotRestoredSize);
                            }
                        }
                    } else {
                        // On the first pass only columns 1 and 2 are filled; column 3 is filled on
                        // later calls, when the rows already exist.
                        GLItemItem = RProgressGLList.Items.Add("Files");
                        GLItemItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                        GLItemItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                        GLItemItem = RProgressGLList.Items.Add("Bytes");
                        GLItemItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                        GLItemItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                    }
                    bUpdateAllItemRunning = false;
                }
            }
        }
        public static string QUADAVIO_VERSION = "FennoVik, Inc.\\Versions";
    }
}

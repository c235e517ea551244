/*
 * Drives NGRestoreUI without a window, through its public restore loop and, by reflection, through
 * private methods. Manager's static fields carry state between the test and the control and
 * between tests. For that reason each test resets the flags it sets, and Host's constructor also
 * clears ProcessCancelled and CanClose. The first test cancels before the loop starts. The second
 * configures the database connection in Manager and reads a restore batch directly.
 */
using System;
using System.Data.SqlClient;
using System.Reflection;
using System.Threading;
using Restore.UIControls;
using Xunit;

/// <summary>The later restore screen NGRestoreUI, driven through its own methods as its host would.</summary>
public class NGRestoreUIFaultTests
{
    [Fact]
    public void CancellingARestoreEndsTheRestoreLoopAndTellsTheHostOnce()
    {
        using (var host = new Host())
        {
            var ui = new NGRestoreUI();
            int cancelled = 0;
            ui.NGCancelled += (s, e) => cancelled++;
            ui.cRestoreList.Add(Host.File(51, @"C:\Data\big.txt", "Q0005", "BIG002.rbx", 100));
            // Set before the thread starts, so the loop sees the cancel on its first check.
            Manager.ProcessCancelled = true;

            // A background thread, so a loop that never ends cannot keep the test process alive
            // after the join times out.
            var run = new Thread(ui.Restore_Start) { IsBackground = true };
            run.Start();

            // The wait is 10000 ms. A loop that ignored the cancel would fail here rather than
            // hang.
            Assert.True(run.Join(10000), "The restore loop went on after the cancel.");
            // Exactly one NGCancelled: a second raise would also fail the test.
            Assert.Equal(1, cancelled);
            Assert.True(Manager.CanClose);
            // Reached only when the asserts pass; otherwise the next Host constructor resets the
            // flag.
            Manager.ProcessCancelled = false;
        }
    }

    /// <summary>Restore All without "most recent only": the batch query goes through the latest-version procedure,
    /// which must exist for it.</summary>
    [Fact]
    public void RestoreAllWithoutLatestOnlyReadsTheMarkedFilesBatch()
    {
        using (var host = new Host())
        {
            TestSupport.SqlServerStandIn sql = host.Catalogue;
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES ('Photos')");
            // A plain row with Restore 0: it has no mark, so the batch must find it through
            // Restore All.
            sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], [Filename], LPathID, PrepSize) " +
                "VALUES (@p0, @p1, 'jpg', 'cat.jpg', 0, 2, 'C:\\Photos\\cat.jpg', 0, 5)", DateTime.Today, sql.Scalar("SELECT MAX(ID) FROM SetNames"));
            // InitiateConnection is called after these static fields are set, and the control is
            // created before it is called.
            Manager.DBType = 1;
            Manager.DBServer = sql.DBServer;
            Manager.DBName = TestSupport.SqlServerStandIn.DBName;
            Manager.DBUser = TestSupport.SqlServerStandIn.DBUser;
            Manager.DBPass = TestSupport.SqlServerStandIn.DBPass;
            var ui = new NGRestoreUI();
            Invoke(ui, "InitiateConnection");
            Manager.Start_RestoreAll = true;
            Manager.ENH_Current_Batch = 0;
            try
            {
                // The reader is disposed by the using block. Exceptions thrown inside the method
                // reach the test wrapped in TargetInvocationException.
                using (var batch = (SqlDataReader)Invoke(ui, "RestoreQuery_SQL_OPTIMIZED_SP", 0L, false, "*.*", DateTime.Today, DateTime.Today, true, true, "", ""))
                {
                    Assert.NotNull(batch);
                    var names = new System.Collections.Generic.List<object>();
                    while (batch.Read()) names.Add(batch["OrigName"]);
                    // OrigName carries the full path that was stored in the Filename column.
                    Assert.Contains(@"C:\Photos\cat.jpg", names);
                }
            }
            finally
            {
                // Reset in finally, so a failed assert cannot leave later tests in Restore All
                // mode.
                Manager.Start_RestoreAll = false;
            }
        }
    }

    /// <summary>
    /// GetMethod returns null for a wrong name, so a typo shows up as a NullReferenceException
    /// here.
    /// </summary>
    private static object Invoke(NGRestoreUI ui, string method, params object[] args) =>
        typeof(NGRestoreUI).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(ui, args);
}

using System.Threading;
using Restore.UIControls;
using Xunit;

/// <summary>The later restore screen NGRestoreUI, driven through its own restore loop as its host would.</summary>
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
            Manager.ProcessCancelled = true;

            var run = new Thread(ui.Restore_Start) { IsBackground = true };
            run.Start();

            Assert.True(run.Join(10000), "The restore loop went on after the cancel.");
            Assert.Equal(1, cancelled);
            Assert.True(Manager.CanClose);
            Manager.ProcessCancelled = false;
        }
    }
}

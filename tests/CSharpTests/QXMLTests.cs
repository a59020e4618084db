/*
 * Drives the QXMLTransfer service and its installer through reflection against a real registry key
 * and a private working folder. The constructor creates the service key and changes into a new
 * temp folder. Dispose restores the old folder and deletes both the key and the folder. The
 * service log is read back with retries while a timer pass may hold it, and tests poll it until an
 * expected line appears. Several tests depend on timing, so each one waits for a log line or a set
 * sleep rather than for a signal.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Threading;
using CyveNix;
using Microsoft.Win32;
using Xunit;

// The service and its installer use the fixed key Services\QXMLTransfer; each test makes it and
// removes it again, and runs in a folder of its own (the service's log is relative).
public class QXMLTests : IDisposable {

    /// <summary>
    /// The path is under HKEY_LOCAL_MACHINE, and RunningValues is a subkey of it.
    /// </summary>
    private const string SERVICE_KEY = @"System\CurrentControlSet\Services\QXMLTransfer";
    private readonly string mDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    private readonly string mOldDir = Environment.CurrentDirectory;

    public QXMLTests() {
        Directory.CreateDirectory(mDir);
        // The log file name is relative, so the log lands in this test's own folder.
        Environment.CurrentDirectory = mDir;
        Registry.LocalMachine.CreateSubKey(SERVICE_KEY).Close();
    }

    public void Dispose() {
        Environment.CurrentDirectory = mOldDir;
        // Passing false lets cleanup succeed even when a test already removed the key.
        Registry.LocalMachine.DeleteSubKeyTree(SERVICE_KEY, false);
        Directory.Delete(mDir, true);
    }

    /// <summary>
    /// Reaches the service's non-public handlers. The inner exception is rethrown so that
    /// Assert.Throws sees the handler's own exception type, not TargetInvocationException.
    /// </summary>
    private static object Call(object pTarget, string pMethod, params object[] pArgs) {
        try {
            return pTarget.GetType().GetMethod(pMethod, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(pTarget, pArgs);
        } catch (TargetInvocationException e) {
            throw e.InnerException;
        }
    }

    /// <summary>
    /// A missing log reads as empty. The filter catches IOException only while i is below 20, so
    /// there are up to 21 reads about 50 ms apart, and the 21st failure propagates.
    /// </summary>
    private string Log() {
        string lFile = Path.Combine(mDir, "QXMLTransfer.log");
        for (int i = 0; ; i++) {
            try {
                return File.Exists(lFile) ? File.ReadAllText(lFile) : "";
            } catch (IOException) when (i < 20) {
                // A timer pass holds the log alone while it writes (Mono shares no write-only open).
                Thread.Sleep(50);
            }
        }
    }

    private static int Count(string pText, string pPart) {
        // Split gives one more piece than there are matches. For example, "x Waking up y Waking
        // up" splits into 3 pieces, so the count is 2.
        return pText.Split(new[] { pPart }, StringSplitOptions.None).Length - 1;
    }

    private void WaitFor(Func<bool> pDone) {
        // Polls up to 100 times at 100 ms, about 10 seconds, then asserts once more with the log
        // text as the failure message.
        for (int i = 0; i < 100 && !pDone(); i++) {
            Thread.Sleep(100);
        }
        Assert.True(pDone(), Log());
    }

    [Fact]
    public void InstallWritesRunningValuesAndUninstallRemovesThem() {
        QXMLInstall lInstall = new QXMLInstall();
        lInstall.Install(new Hashtable());
        using (RegistryKey lKey = Registry.LocalMachine.OpenSubKey(SERVICE_KEY + @"\RunningValues")) {
            // These are the defaults the installer writes: a 15000 ms timer, the c:\ path and the
            // FTPTo host.
            Assert.Equal(15000, lKey.GetValue("Timer"));
            Assert.Equal("c:\\", lKey.GetValue("Path"));
            Assert.Equal("ftpserver.example", lKey.GetValue("FTPTo"));
        }
        lInstall.Uninstall(new Hashtable());
        Assert.Null(Registry.LocalMachine.OpenSubKey(SERVICE_KEY + @"\RunningValues"));
    }

    [Fact]
    public void StartedServiceProcessesXmlFilesAndPauses() {
        string lPath = Path.Combine(mDir, "in");
        Directory.CreateDirectory(lPath);
        File.WriteAllText(Path.Combine(lPath, "a.xml"), "<a/>");
        File.WriteAllText(Path.Combine(lPath, "b.xml"), "<b/>");
        File.WriteAllText(Path.Combine(lPath, "c.txt"), "c");
        using (RegistryKey lKey = Registry.LocalMachine.CreateSubKey(SERVICE_KEY + @"\RunningValues")) {
            // A 1000 ms interval keeps the wait short. Only the two .xml files count as processed,
            // and the .txt file is ignored.
            lKey.SetValue("Timer", 1000);
            lKey.SetValue("Path", lPath);
            lKey.SetValue("FTPTo", "ftpserver.example");
        }
        QXMLTransfer lService = new QXMLTransfer();
        Call(lService, "OnStart", new object[] { new string[0] });
        WaitFor(() => Log().Contains("Processed 2 files."));
        string lLog = Log();
        Assert.Contains("QXMLTransfer Waking up", lLog);
        Assert.Contains("Processed " + Path.Combine(lPath, "a.xml"), lLog);
        Assert.Contains("Processed " + Path.Combine(lPath, "b.xml"), lLog);
        Assert.DoesNotContain("c.txt", lLog);

        Call(lService, "OnPause");
        // Sleeping 1500 ms, longer than the 1000 ms interval, would let at least one more pass
        // happen if the pause had not stopped the timer.
        int lPasses = Count(Log(), "Waking up");
        Thread.Sleep(1500);
        Assert.Equal(lPasses, Count(Log(), "Waking up"));

        Call(lService, "OnContinue");
        WaitFor(() => Count(Log(), "Waking up") > lPasses);
        // TearDown's counter reset throws on Mono once the timer has stopped (no shared counters).
        Assert.Throws<InvalidOperationException>(() => Call(lService, "OnStop"));
    }

    [Fact]
    public void PauseOrStopDuringAPassLeavesTheTimerStopped() {
        string lPath = Path.Combine(mDir, "in");
        Directory.CreateDirectory(lPath);
        // 5000 files make one pass long enough for a control call to arrive while the pass is
        // still running. The 60000 ms interval keeps the timer from starting a pass of its own.
        for (int i = 0; i < 5000; i++) {
            File.WriteAllText(Path.Combine(lPath, i + ".xml"), "<a/>");
        }
        using (RegistryKey lKey = Registry.LocalMachine.CreateSubKey(SERVICE_KEY + @"\RunningValues")) {
            lKey.SetValue("Timer", 60000);
            lKey.SetValue("Path", lPath);
            lKey.SetValue("FTPTo", "ftpserver.example");
        }
        QXMLTransfer lService = new QXMLTransfer();
        Call(lService, "OnStart", new object[] { new string[0] });
        // The private timer field is read so the test can check whether it ends up enabled.
        System.Timers.Timer lTimer = (System.Timers.Timer)typeof(QXMLTransfer).GetField("mProcess", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(lService);
        foreach (string lControl in new[] { "OnPause", "OnStop" }) {
            Thread lPass = new Thread(() => Call(lService, "OnTimer", null, null));
            lPass.Start();
            // The 50 ms head start lets the pass begin before the control call, and the IsAlive
            // check confirms it was still running.
            Thread.Sleep(50);
            try {
                Call(lService, lControl);
            } catch (InvalidOperationException) {
                // OnStop: TearDown's counter reset throws on Mono, as above.
            }
            Assert.True(lPass.IsAlive, lControl + " came after the pass");
            lPass.Join();
            // The finished pass must not re-enable a timer that was paused or stopped while it
            // ran.
            Assert.False(lTimer.Enabled, lControl);
            // Continue re-enables the timer so the next control in the loop starts from a running
            // state.
            Call(lService, "OnContinue");
        }
    }

    [Fact]
    public void StartWithoutRunningValuesLogsAndFails() {
        QXMLTransfer lService = new QXMLTransfer();
        // With no RunningValues subkey, OnStart must throw exactly System.Exception and write the
        // registry message to the log.
        Assert.Throws<Exception>(() => Call(lService, "OnStart", new object[] { new string[0] }));
        Assert.Contains("Could not get registry parameters.", Log());
    }
}

/// <summary>002 ServiceInstaller under Mono with stubs/bin (sc.exe, NET, taskkill) on PATH, installing the 003 build.</summary>
public class ServiceInstallerTests
{
    /// <summary>
    /// Install and removal go through the tool scripts on PATH, which record their effects as files
    /// in the working folder.
    /// </summary>
    static readonly string Exe = Harness.Exe("002_ServiceInstaller", "ServiceInstaller");
    /// <summary>
    /// The ':' separator assumes a Unix host, matching Mono and the /proc checks below.
    /// </summary>
    static readonly Dictionary<string, string> Env = new() { ["PATH"] = Path.Combine(Harness.Root, "stubs", "bin") + ":" + Environment.GetEnvironmentVariable("PATH") };

    [Fact]
    public void NoArgumentShowsTheMessage()
    {
        var r = Harness.RunExe(Exe, null);
        // With no argument the installer exits with code 0 after one message box.
        Assert.Equal((0, 1), (r.ExitCode, r.Boxes));
    }

    [Fact]
    public void InstallStartThenStopAndRemoveTheReportUploadBuild()
    {
        var dir = Harness.NewFolder();
        var st = Path.Combine(dir, "scstate");
        var build = Path.Combine(Harness.Root, "003_AppWindowsService", "src", "bin", "Debug", "net10.0");
        var r = Harness.RunExe(Exe, "I~" + build, dir, Env);
        Assert.Equal(1, r.Boxes);
        // Waits because the install tool runs detached. The recorded binpath keeps the Windows
        // separator.
        Assert.Equal(["binpath=" + build + @"\ReportUpload.exe", "start=auto"], WaitFor(() => File.ReadAllLines(Path.Combine(st, "ReportUpload.service"))));

        Assert.Equal(1, Harness.RunExe(Exe, "S", dir, Env).Boxes);
        // Reads the pid that the start tool recorded for the launched worker.
        var pid = WaitFor(() => int.Parse(File.ReadAllText(Path.Combine(st, "ReportUpload.exe.pid"))));
        try
        {
            Assert.Contains("App.WindowsService.Worker", WaitFor(() => File.ReadAllText(Path.Combine(st, "ReportUpload.log")), s => s.Contains("Worker")));

            // Uninstall shows two message boxes, then the service file vanishes and the worker
            // exits.
            Assert.Equal(2, Harness.RunExe(Exe, "U", dir, Env).Boxes);
            Assert.True(WaitFor(() => !File.Exists(Path.Combine(st, "ReportUpload.service")) && Dead(pid), ok => ok));
        }
        finally { if (!Dead(pid)) System.Diagnostics.Process.GetProcessById(pid).Kill(); }
    }

    /// <summary>
    /// Field 2 of /proc/pid/stat is the process state, and "Z" means it has exited but has not been
    /// reaped.
    /// </summary>
    static bool Dead(int pid) => !Directory.Exists("/proc/" + pid) || File.ReadAllText($"/proc/{pid}/stat").Split(' ')[2] == "Z";

    /// <summary>The tools run detached from the installer: waits up to 30 s for what they leave.</summary>
    static T WaitFor<T>(Func<T> read, Func<T, bool>? done = null)
    {
        for (int i = 0; ; i++)
        {
            // Returns at once when no check is given, and after about 150 tries (~30 s) returns
            // whatever was read.
            try { var v = read(); if (done?.Invoke(v) != false || i > 150) return v; }
            catch (Exception) when (i < 150) { }
            Thread.Sleep(200);
        }
    }
}

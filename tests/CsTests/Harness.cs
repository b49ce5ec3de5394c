using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// What the C# parts' tests share: the SQL Server stand-in with databases made from database/*.sql,
/// the web stand-ins, and programs run as a user starts them (net48 ones under Mono on a display of
/// their own, where every message box is answered with Enter).
/// </summary>
public static class Harness
{
    public static readonly string Root = FindRoot();
    public static readonly int SqlPort = FreePort();
    public static readonly string SqlServer = "127.0.0.1," + SqlPort;
    static readonly string SqlData = NewFolder();
    static Process? sqlStub;

    public record RunResult(int ExitCode, string Output, int Boxes, string WorkDir);

    static string FindRoot()
    {
        var d = AppContext.BaseDirectory;
        while (!File.Exists(Path.Combine(d, "ErpSuite.slnx"))) d = Path.GetDirectoryName(d.TrimEnd('/'))!;
        return d;
    }

    public static int FreePort()
    {
        var l = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        l.Start();
        var port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    public static string NewFolder()
    {
        var d = Path.Combine(Path.GetTempPath(), "erptest-" + Guid.NewGuid().ToString("N")[..8]);
        Directory.CreateDirectory(d);
        return d;
    }

    public static string Exe(string part, string name) => Path.Combine(Root, part, "src", "bin", "Debug", "net48", name + ".exe");

    static string StubDll(string folder, string name) => Path.Combine(Root, "stubs", folder, "bin", "Debug", "net10.0", name + ".dll");

    /// <summary>Starts a stand-in from stubs/ and waits until its port answers; it ends with the test run.</summary>
    public static Process StartStub(string folder, string name, int port, params string[] args)
    {
        var psi = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true, RedirectStandardError = true };
        psi.ArgumentList.Add(StubDll(folder, name));
        foreach (var a in args) psi.ArgumentList.Add(a);
        var p = Process.Start(psi)!;
        p.BeginOutputReadLine(); p.BeginErrorReadLine();
        AppDomain.CurrentDomain.ProcessExit += (_, _) => { if (!p.HasExited) p.Kill(); };
        for (int i = 0; i < 100; i++)
        {
            try { using var c = new System.Net.Sockets.TcpClient("127.0.0.1", port); return p; }
            catch (System.Net.Sockets.SocketException) { Thread.Sleep(200); }
        }
        throw new TimeoutException(name + " did not start");
    }

    /// <summary>Loads database/&lt;file&gt;.sql into a catalog through the stand-in (a new one when catalog is null).</summary>
    public static string NewDatabase(string file = "company", string? catalog = null)
    {
        sqlStub ??= StartStub("sqlserver", "SqlServerStub", SqlPort, "--port", SqlPort.ToString(), "--data", SqlData);
        catalog ??= "Co" + Guid.NewGuid().ToString("N")[..8];
        var psi = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true, RedirectStandardError = true };
        foreach (var a in new[] { StubDll("sqlserver", "SqlServerStub"), "--data", SqlData, "--load", catalog, Path.Combine(Root, "database", file + ".sql") })
            psi.ArgumentList.Add(a);
        using var p = Process.Start(psi)!;
        var errors = p.StandardError.ReadToEndAsync();
        p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        if (p.ExitCode != 0) throw new Exception(errors.Result);
        return catalog;
    }

    public static DataTable Query(string catalog, string sql)
    {
        using var con = new SqlConnection($"Data Source={SqlServer};Initial Catalog={catalog};User ID=sa;Password=x");
        var t = new DataTable();
        con.Open();
        t.Load(new SqlCommand(sql, con).ExecuteReader());
        return t;
    }

    /// <summary>
    /// Runs a net48 program under Mono in its own working folder and its own Xvfb display, and
    /// presses Enter whenever a window is up, until the program ends.
    /// </summary>
    public static RunResult RunExe(string exePath, string? arg, string? workDir = null, IDictionary<string, string>? env = null)
    {
        workDir ??= NewFolder();
        int boxes = 0;
        var xvfb = Process.Start(new ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp -noreset") { RedirectStandardOutput = true, RedirectStandardError = true })!;
        xvfb.BeginErrorReadLine();
        var display = ":" + xvfb.StandardOutput.ReadLine()!.Trim();
        // Xvfb's bare root window is listed too: a box is whatever shows beyond it.
        var idle = Xdo(display, "search", "--onlyvisible", "--name", ".*");
        try
        {
            var psi = new ProcessStartInfo("mono") { WorkingDirectory = workDir, RedirectStandardOutput = true, RedirectStandardError = true };
            psi.ArgumentList.Add(exePath);
            if (arg != null) psi.ArgumentList.Add(arg);
            psi.Environment["DISPLAY"] = display;
            foreach (var kv in env ?? new Dictionary<string, string>()) psi.Environment[kv.Key] = kv.Value;
            using var p = Process.Start(psi)!;
            var output = p.StandardOutput.ReadToEndAsync();
            var errors = p.StandardError.ReadToEndAsync();
            var deadline = DateTime.Now.AddSeconds(90);
            while (!p.WaitForExit(300))
            {
                if (DateTime.Now > deadline) { p.Kill(); throw new TimeoutException(exePath + " " + arg); }
                var shown = Xdo(display, "search", "--onlyvisible", "--name", ".*");
                if (shown == idle) continue;
                Thread.Sleep(500);
                Xdo(display, "key", "Return");
                boxes++;
                while (!p.WaitForExit(200) && Xdo(display, "search", "--onlyvisible", "--name", ".*") == shown && DateTime.Now < deadline) { }
            }
            return new RunResult(p.ExitCode, output.Result + errors.Result, boxes, workDir);
        }
        finally { xvfb.Kill(); }
    }

    static string Xdo(string display, params string[] args)
    {
        var psi = new ProcessStartInfo("xdotool") { RedirectStandardOutput = true, RedirectStandardError = true };
        psi.Environment["DISPLAY"] = display;
        foreach (var a in args) psi.ArgumentList.Add(a);
        using var p = Process.Start(psi)!;
        var s = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        return s.Trim();
    }
}

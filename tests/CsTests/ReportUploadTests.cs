/*
 * Drives the built ReportUpload worker end to end against a fresh company database, a shared
 * DCSONLINE database and a JSON state file that the report backend reads and writes. Each test
 * seeds vouchers, ledgers and pending report requests, calls Run once or twice and then checks the
 * log and the patches and uploads the backend kept. Run must come after the seeding because the
 * worker reads the database and state file only once, on its first logged pass. The state file
 * persists between runs within one test, so a second Run sees what the first one uploaded.
 */
using System.Diagnostics;
using System.Text.Json.Nodes;

/// <summary>
/// 003 ReportUpload: the built worker, started in a folder holding its cloudSettings.ini, against the SQL Server
/// stand-in (a company database and DCSONLINE) and the report backend stand-in (one licence key, devices 11 and 12).
/// </summary>
public class ReportUploadTests
{
    static readonly string[] Reports = ["sales", "salesreturn", "deliverynote", "salesorder", "purchase", "purchasereturn", "receiptnote", "purchaseorder", "ledger"];
    /// <summary>
    /// Shared by every test in the class and created on first use, so rows inserted there need
    /// distinct ids.
    /// </summary>
    static readonly Lazy<string> Dcs = new(() => Harness.NewDatabase("dcsonline", "DCSONLINE"));
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets its own company database,
    /// licence key and state file.
    /// </summary>
    readonly string co = Harness.NewDatabase(), key = Guid.NewGuid().ToString("N"), state = Path.Combine(Harness.NewFolder(), "report.json");

    public ReportUploadTests()
    {
        // One login under the new key with devices 11 and 12, which the worker maps to device ids
        // A and B.
        File.WriteAllText(state, $$"""{"logins":[{"id":1,"cdkey":"{{key}}","loginDetails":[{"id":11,"deviceid":"A"},{"id":12,"deviceid":"B"}]}]}""");
        // Row 100 is the control row whose status must be 'Started' for a run to upload anything.
        Sql("INSERT INTO tblMobileSyncStatus (UniqueID, TableName, status) VALUES (100, 'ERP', 'Started')");
        Sql("INSERT INTO tblItemMaster (ItemID, ItemName, ProductType, CID, Category, MNFID, Manufacturer, ROL, PRate) VALUES (1, 'Item', 'StockItem', 1, 'C', 1, 'M', 0, 10)");
        // This sync row dated today is what yields the "stock:Item" upload after a device's
        // reports.
        Sql("INSERT INTO tblMobileSyncStatus (UniqueID, TableName, refid, action, actiondate) VALUES (99, 'tblItemMaster', 1, 'NEW', '" + DateTime.Today.ToString("yyyy-MM-dd") + "')");
    }

    void Sql(string sql, string? catalog = null) => Harness.Query(catalog ?? co, sql);

    /// <summary>A voucher N{id} of type 1, 2, 4 (tblSales), 5, 6, 8 (tblPurchase) with a line of item 1, or 3, 7 (TBLstockjournal), recorded `days` ago.</summary>
    void Voucher(int id, int type, int days = 0)
    {
        // Type 3 or 7 picks TBLstockjournal with vch columns, types below 5 pick tblSales, and the
        // rest pick tblPurchase. For example, type 6 gives tblPurchase.
        var (t, cols, day) = (type is 3 or 7 ? "TBLstockjournal" : type < 5 ? "tblSales" : "tblPurchase", type is 3 or 7 ? "vchID, VchNo, VchDate" : "InvId, InvNo, InvDate", DateTime.Today.AddDays(-days).ToString("yyyy-MM-dd"));
        Sql($"INSERT INTO {t} ({cols}, VchTypeID, VchType, CCID, CCName, BillAmt) VALUES ({id}, 'N{id}', '{day}', {type}, 'T{type}', 1, 'Main', 100)");
        // Only sales and purchase vouchers get an item line, because stock journals have no item
        // table here.
        if (type is not (3 or 7)) Sql($"INSERT INTO {(type < 5 ? "tblsalesItem" : "tblPurchaseItem")} (InvID, ItemID, Qty) VALUES ({id}, 1, 2)");
        // The sync row's UniqueID equals the voucher id, which lets a test read the sync state of
        // voucher 5 by UniqueID = 5.
        Sql($"INSERT INTO tblMobileSyncStatus (UniqueID, TableName, refid, action, actiondate) VALUES ({id}, '{t}', {id}, 'NEW', '{day}')");
    }

    /// <summary>Pending report requests of a device, as 004 leaves them at the backend.</summary>
    void Ask(int device, params string[] types)
    {
        var s = JsonNode.Parse(File.ReadAllText(state))!;
        // Each type appends a pending request with requeststatus 1. The reportdata array is
        // created on the first append.
        foreach (var t in types)
            (s["reportdata"] ??= new JsonArray()).AsArray().Add(new JsonObject { ["reporttype"] = t, ["requeststatus"] = 1, ["status"] = "x", ["newsignup"] = false, ["companycode"] = co, ["loginDetails"] = device });
        File.WriteAllText(state, s.ToJsonString());
    }

    /// <summary>Starts ReportUpload, waits for its first logged run, ends it; returns the log and what the backend kept.
    /// The report backend stand-in answers unless another backend is given.</summary>
    (string Log, JsonNode Got) Run(string network = "SERVER", string backendPath = "", string? backend = null)
    {
        // Forces DCSONLINE to exist before the worker starts.
        _ = Dcs.Value;
        var dir = Harness.NewFolder();
        // On a Unix host the Windows path is not rooted, so Path.Combine keeps dir and the whole
        // backslashed string becomes the file name inside it.
        File.WriteAllText(Path.Combine(dir, @"C:\RALNEZOData\Settings\cloudSettings.ini"), $"NETWORK^^^{network}\nSERVERNAME^^^{Harness.SqlServer}\nCDKEY^^^{key}\nPRODUCT^^^ERP\nREPORTUPLOAD^^^{co}\n");
        var port = Harness.FreePort();
        // The backend is started only when no other backend URL is passed. It shares the state
        // file, so the state read after the run reflects what it received.
        var stub = backend == null ? Harness.StartStub("web", "WebStubs", port, "report", "--port", port.ToString(), "--state", state) : null;
        var psi = new ProcessStartInfo("dotnet", Path.Combine(Harness.Root, "003_AppWindowsService", "src", "bin", "Debug", "net10.0", "ReportUpload.dll")) { WorkingDirectory = dir, RedirectStandardOutput = true };
        // backendPath is appended to the base URL, so "/missing" sends every request to that
        // prefix.
        psi.Environment["ReportBackendUrl"] = backend ?? $"http://127.0.0.1:{port}{backendPath}";
        psi.Environment["DcsOnlineServer"] = Harness.SqlServer;
        // JSON formatting puts one object per line, carrying the category and a Message field,
        // which is what the loop below matches and parses.
        psi.Environment["Logging__Console__FormatterName"] = "json";
        using var p = Process.Start(psi)!;
        try
        {
            while (true)
            {
                // A null line means the process closed its output before logging. A silent worker
                // makes WaitAsync time out after 90 s and fail through Result.
                var line = p.StandardOutput.ReadLineAsync().WaitAsync(TimeSpan.FromSeconds(90)).Result ?? throw new Exception("ReportUpload ended");
                // Returns on the first Worker-category line, so only the log of the first pass is
                // seen.
                if (line.Contains("\"App.WindowsService.Worker\"")) return (JsonNode.Parse(line)!["Message"]!.ToString(), JsonNode.Parse(File.ReadAllText(state))!);
            }
        }
        finally { p.Kill(); stub?.Kill(); stub?.WaitForExit(); }
    }

    /// <summary>
    /// Gives "id=paidstatus" for each patch, or an empty array when the backend got none.
    /// </summary>
    static string[] Patches(JsonNode got) => got["patches"]?.AsArray().Select(p => p!["id"] + "=" + p["body"]!["paidstatus"]).ToArray() ?? [];

    /// <summary>Each upload as device:report:names (invno, item, vchtype or ledger of each row).</summary>
    static string[] Uploads(JsonNode got) => got["reportdata"]!.AsArray().Where(r => r!["jsonurl"] != null).Select(r => r!["loginDetails"] + ":" + r["reporttype"] + ":"
        + string.Join(",", r["jsonurl"]!.AsArray().Select(x => x!["invno"] ?? x["itemname"] ?? x["vchtype"] ?? x["lname"]))).ToArray();

    [Fact]
    public void UploadsEachRequestedReportOnceThenStockAndAnalysis()
    {
        // Voucher id equals type, giving N1 to N8 one per report. Analysis lists only T1, T2, T4,
        // T5, T6 and T8 because types 3 and 7 are stock journals.
        for (int t = 1; t <= 8; t++) Voucher(t, t);
        Sql("INSERT INTO tblLedger (Lid, LName, AccountGroupID, CurrentBalance) VALUES (1, 'Cash', 10, 50)");
        Ask(11, Reports);
        var (log, got) = Run();
        // Both logins are patched with paidstatus false because DCSONLINE holds no expiry row for
        // them.
        Assert.Equal(["11=false", "12=false"], Patches(got));
        Assert.Equal(["11:sales:N1", "11:salesreturn:N2", "11:deliverynote:N3", "11:salesorder:N4", "11:purchase:N5", "11:purchasereturn:N6", "11:receiptnote:N7", "11:purchaseorder:N8", "11:ledger:Cash", "11:stock:Item", "11:analysis:T1,T2,T4,T5,T6,T8"], Uploads(got));
        // Device ids are stored comma-wrapped in the synced list.
        Assert.Equal(",11,", Harness.Query(co, "SELECT logindetailsid_sync_done FROM tblMobileSyncStatus WHERE UniqueID = 5").Rows[0][0]);
        Assert.Contains($"{co} sales uploaded", log);
        Assert.Contains("No request for sales", log);
    }

    [Fact]
    public void NetworkOtherThanServerDoesNothing()
    {
        Voucher(1, 1);
        Ask(11, "sales");
        // With NETWORK set to CLIENT the worker logs an empty message and sends nothing.
        var (log, got) = Run("CLIENT");
        Assert.Equal("", log.Trim());
        Assert.Empty(Patches(got));
        Assert.Empty(Uploads(got));
    }

    [Fact]
    public void PaidDeviceGetsAllVouchersFreeDeviceOnlyTheLastMonth()
    {
        var id = Random.Shared.Next();
        // A random id avoids clashes in the shared database. Device A expires today and is still
        // paid, while B expired yesterday.
        Sql($"INSERT INTO tblReportAMC (id, cdkey, deviceid, ReportAMCExpiry) VALUES ({id}, '{key}', 'A', '{DateTime.Today:yyyy-MM-dd}'), ({id + 1}, '{key}', 'B', '{DateTime.Today.AddDays(-1):yyyy-MM-dd}')", Dcs.Value);
        Voucher(1, 1);
        Voucher(2, 1, 60);
        Ask(11, "sales");
        Ask(12, "sales");
        var (_, got) = Run();
        // Device 11 is patched twice, false then true, while 12 only gets false.
        Assert.Equal(["11=false", "11=true", "12=false"], Patches(got));
        // The 60-day-old N2 reaches only the paid device.
        Assert.Equal(["11:sales:N1,N2", "11:stock:Item", "11:analysis:T1", "12:sales:N1", "12:stock:Item", "12:analysis:T1"], Uploads(got));
    }

    [Fact]
    public void StatusOtherThanStartedStopsTheRun()
    {
        // Any status but 'Started' on row 100 stops the run before uploads.
        Sql("UPDATE tblMobileSyncStatus SET status = 'Stopped' WHERE UniqueID = 100");
        Voucher(1, 1);
        Ask(11, "sales");
        var (log, got) = Run();
        Assert.Equal("Upload service Stopped from front end application ERP.", log.Trim());
        Assert.Empty(Uploads(got));
    }

    [Fact]
    public void SyncedRowsAreNotSentAgainToTheSameDevice()
    {
        Voucher(1, 1);
        Ask(11, "sales");
        Run();
        Voucher(2, 1);
        Ask(11, "sales");
        Ask(12, "sales");
        // Device 11 gets only N2 and no stock row, since Item and N1 were marked synced for it by
        // the first run, while 12 still gets everything.
        var (_, got) = Run();
        Assert.Equal(["11:sales:N1", "11:stock:Item", "11:analysis:T1", "11:sales:N2", "11:analysis:T1", "12:sales:N1,N2", "12:stock:Item", "12:analysis:T1"], Uploads(got));
    }

    [Fact]
    public void ErrorAnswerFromTheBackendIsLoggedAndEndsTheRun()
    {
        Ask(11, "sales");
        // The backend answers NotFound at that path, so fetching requests fails before any patch.
        var (log, got) = Run(backendPath: "/missing");
        Assert.Contains("ERROR on fetching report requests.", log);
        Assert.Contains("NotFound", log);
        Assert.Empty(Patches(got));
    }

    [Fact]
    public void EmptyAnswerToAReportRequestCountsAsNoRequest()
    {
        // A minimal backend that returns the kept logins for /login and an empty body for every
        // other path.
        var port = Harness.FreePort();
        using var api = new System.Net.HttpListener();
        api.Prefixes.Add($"http://127.0.0.1:{port}/");
        api.Start();
        var logins = JsonNode.Parse(File.ReadAllText(state))!["logins"]!.ToJsonString();
        // The loop never exits. It runs until the test ends and the listener is disposed.
        _ = Task.Run(() =>
        {
            while (true)
            {
                var c = api.GetContext();
                using var w = new StreamWriter(c.Response.OutputStream);
                w.Write(c.Request.Url!.AbsolutePath == "/login" ? logins : "");
            }
        });
        // Passing a backend URL skips starting the usual backend.
        var (log, _) = Run(backend: $"http://127.0.0.1:{port}");
        Assert.Contains("No request for sales", log);
        Assert.Contains("No request for ledger", log);
    }
}

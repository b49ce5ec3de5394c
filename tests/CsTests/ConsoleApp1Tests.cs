using System.Text.Json.Nodes;

/// <summary>004 ConsoleApp1 under Mono, against the report backend stand-in on App.config's port 8000.</summary>
public class ConsoleApp1Tests
{
    /// <summary>
    /// The tests expect this text both when no argument is given and when a device id is empty.
    /// </summary>
    const string Usage = "Please enter an argument. There is no argument provided!";
    /// <summary>
    /// Expected relies on each device posting exactly these eleven types, in this order.
    /// </summary>
    static readonly string[] Types = ["sales", "purchase", "salesreturn", "purchasereturn", "salesorder", "purchaseorder", "deliverynote", "receiptnote", "analysis", "ledger", "stock"];

    /// <summary>Runs the exe with a fresh stand-in; whileUp runs before the stand-in ends. Returns the run and what the stand-in kept.</summary>
    static (Harness.RunResult Run, JsonObject Got) Run(string arg, Action whileUp = null)
    {
        var state = Path.Combine(Harness.NewFolder(), "report.json");
        var stub = Harness.StartStub("web", "WebStubs", 8000, "report", "--port", "8000", "--state", state);
        try
        {
            var r = Harness.RunExe(Harness.Exe("004_ConsoleApp1", "ConsoleApp1"), arg);
            whileUp?.Invoke();
            return (r, File.Exists(state) ? JsonNode.Parse(File.ReadAllText(state))!.AsObject() : []);
        }
        finally { stub.Kill(); stub.WaitForExit(); }
    }

    /// <summary>
    /// Gives strings such as 5={"paidstatus":true}, one for each PATCH.
    /// </summary>
    static string[] Patches(JsonObject got) => got["patches"]?.AsArray().Select(p => p!["id"] + "=" + p["body"]!.ToJsonString()).ToArray() ?? [];

    static string[] Requests(JsonObject got) => got["reportdata"]?.AsArray().Select(q => q!["loginDetails"] + ":" + q["reporttype"]).ToArray() ?? [];

    /// <summary>
    /// For example, Expected(5, 7) gives 22 strings: all of device 5's types come before any of
    /// device 7's.
    /// </summary>
    static string[] Expected(params int[] ids) => ids.SelectMany(id => Types.Select(t => id + ":" + t)).ToArray();

    [Fact]
    public void C1_NoArgumentPrintsMessageAndSendsNothing()
    {
        var (r, got) = Run(null);
        Assert.Equal(0, r.ExitCode);
        Assert.Contains(Usage, r.Output);
        Assert.Empty(got);
    }

    [Fact]
    public void C2_EachDeviceIsPatchedWithItsPaidFlag()
    {
        var (r, got) = Run("CO1æ5~active~trueæ7~inactive~false");
        Assert.Equal(0, r.ExitCode);
        Assert.Equal(["5={\"paidstatus\":true}", "7={\"paidstatus\":false}"], Patches(got));
    }

    [Fact]
    public void C3_EachDevicePostsElevenRequestsThatTheUploaderFinds()
    {
        string poll = "";
        var (r, got) = Run("CO1æ5~active~trueæ7~inactive~false", () =>
            poll = new HttpClient().GetStringAsync("http://127.0.0.1:8000/reportdata?requeststatus=1&&companycode=CO1&&reporttype=ledger&&loginDetails=7").Result);
        Assert.Equal(0, r.ExitCode);
        Assert.Equal(Expected(5, 7), Requests(got));
        Assert.All(got["reportdata"]!.AsArray(), q => Assert.Equal(("CO1", "1", false), ((string)q!["companycode"]!, (string)q["requeststatus"]!, (bool)q["newsignup"]!)));
        var found = Assert.Single(JsonNode.Parse(poll)!.AsArray());
        Assert.Equal("inactive", (string)found!["status"]!);
    }

    [Fact]
    public void EmptyDeviceIdStopsTheRunWithTheMessage()
    {
        // The empty id sits between devices 5 and 7, so 7 must get neither a patch nor any
        // requests.
        var (r, got) = Run("CO2æ5~active~trueæ~active~trueæ7~active~true");
        Assert.Contains(Usage, r.Output);
        Assert.Equal(["5={\"paidstatus\":true}"], Patches(got));
        Assert.Equal(Expected(5), Requests(got));
    }

    [Fact]
    public void PaidFlagNotTrueOrFalseEndsTheRun()
    {
        // "True" is accepted as true, while "yes" must throw and stop the run before device 7.
        var (r, got) = Run("CO3æ5~active~Trueæ7~active~yes");
        Assert.NotEqual(0, r.ExitCode);
        Assert.Contains("FormatException", r.Output);
        Assert.Equal(["5={\"paidstatus\":true}"], Patches(got));
        Assert.Equal(Expected(5), Requests(got));
    }

    [Fact]
    public void DeviceIdIsReadAsANumberAndNonNumericGivesZero()
    {
        // "abc" must give 0 and "0x1F" must give 31.
        var (_, got) = Run("CO4æabc~active~falseæ0x1F~active~false");
        Assert.Equal(["0={\"paidstatus\":false}", "31={\"paidstatus\":false}"], Patches(got));
    }
}

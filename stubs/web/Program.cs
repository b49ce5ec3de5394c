// Starts one of the web stand-ins (Report.cs, Vsdc.cs, EWayBill.cs), on 127.0.0.1 only:
//   WebStubs <report|vsdc|ewaybill> --port N --state FILE [--logins FILE]
// Each keeps what it is sent in its state file (JSON), rewritten on every change and read back at start.
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

string? Opt(string n) { var i = Array.IndexOf(args, n); return i >= 0 && i + 1 < args.Length ? args[i + 1] : null; }
var kind = args.FirstOrDefault() ?? "";
var state = new State(Opt("--state") ?? kind + "-state.json");
var builder = WebApplication.CreateSlimBuilder();
builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
builder.WebHost.UseUrls("http://127.0.0.1:" + (Opt("--port") ?? (kind == "report" ? "8000" : kind == "vsdc" ? "7171" : "8080")));
var app = builder.Build();
switch (kind)
{
    case "report": Report.Map(app, state, Opt("--logins")); break;
    case "vsdc": Vsdc.Map(app, state); break;
    case "ewaybill": EWayBill.Map(app, state); break;
    default: Console.Error.WriteLine("usage: WebStubs <report|vsdc|ewaybill> --port N --state FILE [--logins FILE]"); return 2;
}
app.Run();
return 0;

class State(string path)
{
    public JsonObject Root = File.Exists(path) ? JsonNode.Parse(File.ReadAllText(path))!.AsObject() : new JsonObject();
    public JsonArray List(string name) => (Root[name] ??= new JsonArray()).AsArray();
    public JsonObject Obj(string name) => (Root[name] ??= new JsonObject()).AsObject();
    public void Save()
    {
        File.WriteAllText(path + ".tmp", Root.ToJsonString(new JsonSerializerOptions(Plain) { WriteIndented = true }));
        File.Move(path + ".tmp", path, true);
    }
    // Plain text in the JSON: 005 looks for "'custTpin': ..." in the raw answer, so quotes stay unescaped.
    static readonly JsonSerializerOptions Plain = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
    public static IResult Json(JsonNode n) => Results.Content(n.ToJsonString(Plain), "application/json");
}

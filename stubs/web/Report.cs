// Stand-in for the report backend (port 8000) called by 003 (ReportUpload) and 004: the logins of a licence
// key, each device's paid status, report requests posted by 004 and report data uploaded by 003.
// State: {"logins":[{id,cdkey,loginDetails:[{id,deviceid,paidstatus}]}], "patches":[{id,body}], "reportdata":[records as posted]}
using System.Text.Json.Nodes;

static class Report
{
    static bool Same(JsonNode? n, string? v) => string.Equals(n?.ToString(), v, StringComparison.OrdinalIgnoreCase);

    public static void Map(WebApplication app, State s, string? logins)
    {
        if (logins != null) { s.Root["logins"] = JsonNode.Parse(File.ReadAllText(logins)); s.Save(); }

        app.MapGet("/login", (string? cdkey) =>
        {
            lock (s) return State.Json(new JsonArray(s.List("logins").Where(l => Same(l?["cdkey"], cdkey)).Select(l => l!.DeepClone()).ToArray()));
        });

        app.MapMethods("/logindetails/{id}", ["PATCH"], async (string id, HttpRequest r) =>
        {
            var body = (await JsonNode.ParseAsync(r.Body))!.AsObject();
            lock (s)
            {
                s.List("patches").Add(new JsonObject { ["id"] = id, ["body"] = body.DeepClone() });
                var d = s.List("logins").SelectMany(l => l!["loginDetails"]!.AsArray()).FirstOrDefault(d => Same(d?["id"], id));
                if (d != null) foreach (var p in body) d[p.Key] = p.Value?.DeepClone();
                s.Save();
                return d == null ? Results.NotFound() : State.Json(d);
            }
        });

        // One record (003's upload, with jsonurl) or an array of records (004's requests). An upload answers
        // the pending requests of its company, report type and device.
        app.MapPost("/reportdata", async (HttpRequest r) =>
        {
            var body = await JsonNode.ParseAsync(r.Body);
            var recs = body is JsonArray a ? a.ToArray() : [body];
            lock (s)
            {
                var list = s.List("reportdata");
                foreach (var rec in recs)
                {
                    if (rec?["jsonurl"] != null)
                        foreach (var q in list.Where(q => Same(q?["requeststatus"], "1") && new[] { "companycode", "reporttype", "loginDetails" }.All(k => Same(q![k], rec[k]?.ToString()))))
                            q!["requeststatus"] = 0;
                    list.Add(rec?.DeepClone());
                }
                s.Save();
                return State.Json(new JsonObject { ["saved"] = recs.Length });
            }
        });

        // Query e.g. requeststatus=1&&companycode=C&&reporttype=T&&loginDetails=N: every given field must match.
        app.MapGet("/reportdata", (HttpRequest r) =>
        {
            lock (s) return State.Json(new JsonArray(s.List("reportdata")
                .Where(q => r.Query.Where(p => p.Key != "").All(p => Same(q?[p.Key], p.Value.ToString())))
                .Select(q => q!.DeepClone()).ToArray()));
        });
    }
}

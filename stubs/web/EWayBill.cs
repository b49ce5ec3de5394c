// Stand-in for the e-way bill endpoint that 001 "Save" posts to (URL given in 001's argument): takes a POST
// at any path, keeps its headers (client_Id, client_Secret, GSTIN, ...) and body, and answers from them.
// State: {"posts":[{path,headers:{name:value},body}]}
using System.Text.Json;
using System.Text.Json.Nodes;

static class EWayBill
{
    public static void Map(WebApplication app, State s) => app.Run(async ctx =>
    {
        var text = await new StreamReader(ctx.Request.Body).ReadToEndAsync();
        JsonNode? body;
        try { body = JsonNode.Parse(text); } catch (JsonException) { body = text; }
        var headers = new JsonObject();
        foreach (var h in ctx.Request.Headers) headers[h.Key] = h.Value.ToString();
        lock (s)
        {
            s.List("posts").Add(new JsonObject { ["path"] = ctx.Request.Path.Value, ["headers"] = headers, ["body"] = body?.DeepClone() });
            s.Save();
        }
        var gstin = ctx.Request.Headers["GSTIN"].ToString();
        await State.Json(new JsonObject { ["status"] = "received", ["gstin"] = gstin, ["body"] = body?.DeepClone() }).ExecuteAsync(ctx);
    });
}

// Stand-in for the tax authority's VSDC (virtual sales data controller) that 005 posts stock to:
// POST <base>/stock/saveStockItems and <base>/stockMaster/saveStockMaster (any base path, "//" accepted).
// State: {"requests":[{path,body,resultCd}], "stock":{itemCd: rsdQty}}
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

static class Vsdc
{
    public static void Map(WebApplication app, State s) => app.Run(async ctx =>
    {
        var path = Regex.Replace(ctx.Request.Path.Value ?? "", "/+", "/").TrimEnd('/');
        string cd = "000", msg = "Succeeded";
        if (ctx.Request.Method != "POST" || !(path.EndsWith("/stock/saveStockItems") || path.EndsWith("/stockMaster/saveStockMaster")))
        {
            ctx.Response.StatusCode = 404;
            return;
        }
        var body = await JsonNode.ParseAsync(ctx.Request.Body);
        lock (s)
        {
            if (path.EndsWith("/stock/saveStockItems"))
            {
                if (!Regex.IsMatch(body?["custTpin"]?.ToString() ?? "", @"^\d{10}$"))
                    (cd, msg) = ("910", "Request parameter error: 'custTpin': Must be a valid TPIN");
            }
            else foreach (var i in body!["stockItemList"]!.AsArray()) s.Obj("stock")[i!["itemCd"]!.ToString()] = i["rsdQty"]?.DeepClone();
            s.List("requests").Add(new JsonObject { ["path"] = path, ["body"] = body?.DeepClone(), ["resultCd"] = cd });
            s.Save();
        }
        await State.Json(new JsonObject { ["resultCd"] = cd, ["resultMsg"] = msg, ["resultDt"] = DateTime.Now.ToString("yyyyMMddHHmmss"), ["data"] = null }).ExecuteAsync(ctx);
    });
}

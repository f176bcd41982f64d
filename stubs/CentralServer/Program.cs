// Stand-in for the CalmeFen central server and for the caja terminal that receives orders over
// the LAN, neither of which can be had here. It serves only the routes the POS calls, from its own
// JSON files in the working folder:
//   users.json                  users: userId, userName, password, schemaIds
//   schemas.json                schemas: schemaId, schemaName
//   entities.json               each entity the server keeps and the name of its key column
//   entities/<ENTITY>.json      the instances of an entity, with the POS's local column names
//                               (MATERIAL.json: MATE_ID, MATE_NOMBRE, ...); a missing file is empty
//   files/<fileId>.<ext>        attached files (article photos), named by the id the instance keeps
//                               in the attribute (MATE_FOTO_1)
//   caja/ordenes.json           orders the caja terminal received (made on the first one)
// On start, every seed file (data/ next to the binary) that the working folder lacks is copied
// there; all writes go to the working folder, so a new folder starts from the seed.
//
// Start: dotnet run --project stubs/CentralServer -- --urls http://127.0.0.1:5080
//          [--data <working folder; default data-work next to the binary>]
//          [--pairing-key <caja pairing key; default PairingKey in appsettings.json>]

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;

// appsettings.json and the seed are read next to the binary, wherever it is started from.
var builder = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory });
builder.Configuration.AddCommandLine(args, new Dictionary<string, string>
{
    ["--data"] = "DataFolder",
    ["--pairing-key"] = "PairingKey",
});
builder.Services.ConfigureHttpJsonOptions(o => o.SerializerOptions.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping);
var app = builder.Build();

string workDir = Path.GetFullPath(app.Configuration["DataFolder"] ?? Path.Combine(AppContext.BaseDirectory, "data-work"));
string pairingKey = app.Configuration["PairingKey"] ?? "";
CopyMissing(Path.Combine(AppContext.BaseDirectory, "data"), workDir);
Directory.CreateDirectory(Path.Combine(workDir, "entities"));
Directory.CreateDirectory(Path.Combine(workDir, "files"));

var gate = new object();
var tokens = new ConcurrentDictionary<string, JsonObject>();
var keys = JsonNode.Parse(File.ReadAllText(Path.Combine(workDir, "entities.json"))).AsObject()
    .ToDictionary(k => k.Key, k => Text(k.Value));
var wireOptions = new JsonSerializerOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
var fileOptions = new JsonSerializerOptions(wireOptions) { WriteIndented = true };
string[] operators = { "=", "!=", "<>", ">", ">=", "<", "<=" };

// Every /api route but nop and the caja's needs a token that /token gave.
app.Use(async (ctx, next) =>
{
    string path = ctx.Request.Path.Value.TrimEnd('/').ToLowerInvariant();
    if (path.StartsWith("/api/") && path != "/api/accountapi/nop" && path != "/api/ordenes")
    {
        string auth = ctx.Request.Headers.Authorization.ToString();
        if (!auth.StartsWith("Bearer ") || !tokens.TryGetValue(auth.Substring(7).Trim(), out JsonObject user))
        {
            ctx.Response.StatusCode = 401;
            await ctx.Response.WriteAsJsonAsync(new { error = "Authorization has been denied for this request." });
            return;
        }
        ctx.Items["user"] = user;
    }
    await next();
});

app.MapPost("/token", async (HttpRequest req) =>
{
    var form = req.HasFormContentType ? await req.ReadFormAsync() : null;
    if (form == null || form["grant_type"].ToString() != "password")
        return Results.Json(new { error = "unsupported_grant_type" }, statusCode: 400);

    JsonObject user = ReadArray(Path.Combine(workDir, "users.json")).OfType<JsonObject>()
        .FirstOrDefault(u => string.Equals(Text(u["userName"]), form["userName"].ToString(), StringComparison.OrdinalIgnoreCase));
    if (user == null || Text(user["password"]) != form["password"].ToString())
        return Results.Json(new { error = "invalid_grant", error_description = "El usuario o la contraseña son incorrectos." }, statusCode: 400);

    string token = Convert.ToHexString(RandomNumberGenerator.GetBytes(32));
    tokens[token] = user;
    return Results.Json(new { access_token = token, token_type = "bearer", userName = Text(user["userName"]) });
});

app.MapGet("/api/accountapi/nop", () => Results.Ok());

app.MapGet("/api/AccountApi/GetLoginInformation", (HttpContext ctx) =>
{
    var user = (JsonObject)ctx.Items["user"];
    string schemaId = ctx.Request.Query["schemaId"];
    // host stays null: the POS keeps the Host it is configured with.
    return Results.Json(new
    {
        schemaName = Allowed(ctx, schemaId) ? Text(Schema(schemaId)["schemaName"]) : null,
        userId = Long(user["userId"]),
        userName = Text(user["userName"]),
        offLineLogin = false,
        host = (string)null,
    });
});

app.MapPost("/api/InstancesAPI/SaveInstancePOST2", async (HttpContext ctx) =>
{
    var body = await ReadJson(ctx.Request) as JsonObject;
    string entity = Text(body?["entityName"])?.ToUpperInvariant();
    if (!Allowed(ctx, Text(body?["schemaId"])))
        return SaveError("El usuario no tiene permisos sobre el esquema " + Text(body?["schemaId"]) + ".");
    if (entity == null || !keys.TryGetValue(entity, out string key))
        return SaveError("Entidad desconocida: " + entity + ".");
    JsonObject instance;
    try { instance = JsonNode.Parse(Text(body["json"]) ?? "") as JsonObject; }
    catch (JsonException) { instance = null; }
    if (instance == null)
        return SaveError("La instancia no es un JSON válido.");

    lock (gate)
    {
        JsonArray rows = Rows(entity);
        long id = Long(instance[key]) ?? Long(instance["id"]) ?? 0;
        JsonObject row;
        if (id > 0)
        {
            row = rows.OfType<JsonObject>().FirstOrDefault(r => Long(r[key]) == id);
            if (row == null)
                return SaveError("No existe " + entity + " con id " + id + ".");
            foreach (var p in instance.ToList())
                row[p.Key] = p.Value?.DeepClone();
        }
        else
        {
            id = rows.OfType<JsonObject>().Select(r => Long(r[key]) ?? 0).DefaultIfEmpty(0).Max() + 1;
            row = instance;
            row[key] = id;
            rows.Add(row);
        }
        // An invoiced order is processed into its ticket (number and total), which the POS reads
        // back when it recovers the order and voids it with a credit note.
        if (entity == "ORDEN_DE_VENTA" && row["ORDV_NRO_FACTURA"] != null && (row["Ticket"] as JsonArray)?.Count is null or 0)
            row["Ticket"] = new JsonArray(new JsonObject
            {
                ["TIDO_GUID"] = Guid.NewGuid().ToString(),
                ["TIDO_NRO_FACTURA"] = row["ORDV_NRO_FACTURA"].DeepClone(),
                ["TIDO_TOTAL"] = row["ORDV_TOTAL"]?.DeepClone(),
            });
        // Child instances (order lines, payments, ...) get their own ids, as the POS pairs them
        // with its local copies afterwards.
        long childId = rows.OfType<JsonObject>().SelectMany(Children).Select(c => Long(c["id"]) ?? 0).DefaultIfEmpty(0).Max();
        foreach (JsonObject child in Children(row).Where(c => (Long(c["id"]) ?? 0) <= 0))
            child["id"] = ++childId;
        row["AUDI_FECHA_MODIF"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
        SaveRows(entity, rows);
        return Json(new JsonObject { ["ok"] = true, ["newId"] = id, ["error"] = null, ["parameter"] = WithId(row, key).ToJsonString(wireOptions) });
    }
});

app.MapGet("/api/InstancesAPI/GetInstanceFull", (HttpContext ctx) =>
    GetInstance(ctx, ctx.Request.Query["entityName"], ctx.Request.Query["id"]));

app.MapGet("/api/public/{entity}", (HttpContext ctx, string entity) =>
    GetInstance(ctx, entity, ctx.Request.Query["id"]));

app.MapPost("/api/public/{entity}/query", async (HttpContext ctx, string entity) =>
{
    entity = entity.ToUpperInvariant();
    if (!Allowed(ctx, ctx.Request.Query["schemaId"])) return Denied(ctx);
    if (!keys.TryGetValue(entity, out string key)) return UnknownEntity(entity);
    if (await ReadJson(ctx.Request) is not JsonObject body)
        return Results.Json(new { error = "El cuerpo de la consulta no es un JSON válido." }, statusCode: 400);

    List<JsonObject> rows;
    lock (gate) rows = Rows(entity).OfType<JsonObject>().ToList();
    foreach (JsonObject filter in (body["filters"] as JsonArray ?? new JsonArray()).OfType<JsonObject>())
    {
        string column = Text(filter["columnName"]), op = Text(filter["operator"]) ?? "=", value = Text(filter["value"]);
        if (!operators.Contains(op))
            return Results.Json(new { error = "Operador no soportado: " + op }, statusCode: 400);
        rows = rows.Where(r => Matches(Field(r, column, key), op, value)).ToList();
    }

    // Pages are numbered from 1; no pageSize means every row.
    int page = Math.Max(1, (int)(Long(body["page"]) ?? 1)), pageSize = (int)(Long(body["pageSize"]) ?? 0);
    var pageRows = pageSize > 0 ? rows.Skip((page - 1) * pageSize).Take(pageSize) : rows;
    var fields = (body["columns"] as JsonArray)?.OfType<JsonObject>().Select(c => Text(c["field"])).Where(f => f != null).ToList();
    var data = pageRows.Select(r => fields == null || fields.Count == 0
        ? WithId(r, key)
        : new JsonObject(fields.Distinct().Select(f => KeyValuePair.Create(f, Field(r, f, key)?.DeepClone()))));
    return Json(new JsonObject { ["data"] = new JsonArray(data.ToArray<JsonNode>()), ["total"] = rows.Count });
});

app.MapGet("/api/public/{entity}/search", (HttpContext ctx, string entity) =>
{
    entity = entity.ToUpperInvariant();
    if (!Allowed(ctx, ctx.Request.Query["schemaId"])) return Denied(ctx);
    if (!keys.TryGetValue(entity, out string key)) return UnknownEntity(entity);
    // Every query parameter but schemaId is a column that must equal its value.
    var filters = ctx.Request.Query.Where(q => !q.Key.Equals("schemaId", StringComparison.OrdinalIgnoreCase)).ToList();
    List<JsonObject> rows;
    lock (gate) rows = Rows(entity).OfType<JsonObject>().ToList();
    var found = rows.Where(r => filters.All(f => Matches(Field(r, f.Key, key), "=", f.Value.ToString()))).Select(r => WithId(r, key));
    return Json(new JsonObject { ["data"] = new JsonArray(found.ToArray<JsonNode>()) });
});

app.MapGet("/api/public/{entity}/file", (HttpContext ctx, string entity) =>
{
    entity = entity.ToUpperInvariant();
    if (!Allowed(ctx, ctx.Request.Query["schemaId"])) return Denied(ctx);
    if (!keys.TryGetValue(entity, out string key)) return UnknownEntity(entity);
    string attribute = ctx.Request.Query["attributeName"];
    JsonObject row;
    lock (gate) row = Find(Rows(entity), key, ctx.Request.Query["instanceId"]);
    // The instance keeps the file id in the attribute, with or without the entity prefix.
    string fileId = Text(row?.FirstOrDefault(p => p.Key.Equals(attribute, StringComparison.OrdinalIgnoreCase)
        || p.Key.EndsWith("_" + attribute, StringComparison.OrdinalIgnoreCase)).Value);
    if (string.IsNullOrEmpty(fileId) || !fileId.All(char.IsLetterOrDigit))
        return Results.NotFound();
    string path = Directory.GetFiles(Path.Combine(workDir, "files"), fileId + ".*").FirstOrDefault();
    if (path == null)
        return Results.NotFound();
    if (!new FileExtensionContentTypeProvider().TryGetContentType(path, out string contentType))
        contentType = "application/octet-stream";
    return Results.File(File.ReadAllBytes(path), contentType);
});

// The caja terminal: a vendor station sends it an order, with the key it was paired with.
app.MapPost("/api/ordenes", async (HttpContext ctx) =>
{
    string key = ctx.Request.Headers["X-Calmefen-Pairing-Key"];
    if (pairingKey != "" && string.IsNullOrEmpty(key))
        return Results.Json(new { error = "Falta la clave de emparejamiento de la caja." }, statusCode: 401);
    if (pairingKey != "" && key != pairingKey)
        return Results.Json(new { error = "La clave de emparejamiento no es la de esta caja." }, statusCode: 403);
    if (await ReadJson(ctx.Request) is not JsonObject orden)
        return Results.Json(new { error = "La orden no es un JSON válido." }, statusCode: 400);

    lock (gate)
    {
        string path = Path.Combine(workDir, "caja", "ordenes.json");
        JsonArray ordenes = ReadArray(path);
        // An order sent again (same ORDV_GUID) replaces the one received before.
        string guid = Text(orden["ORDV_GUID"]);
        var previa = ordenes.OfType<JsonObject>().FirstOrDefault(o => guid != null && Text(o["ORDV_GUID"]) == guid);
        if (previa != null)
            ordenes.Remove(previa);
        ordenes.Add(orden);
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, ordenes.ToJsonString(fileOptions));
        return Results.Json(new { ok = true, ordenesEnCaja = ordenes.Count });
    }
});

app.Run();

IResult GetInstance(HttpContext ctx, string entity, string id)
{
    entity = (entity ?? "").ToUpperInvariant();
    if (!Allowed(ctx, ctx.Request.Query["schemaId"])) return Denied(ctx);
    if (!keys.TryGetValue(entity, out string key)) return UnknownEntity(entity);
    JsonObject row;
    lock (gate) row = Find(Rows(entity), key, id);
    // Not found answers 404 with an empty body, which the POS reads as no instance.
    return row == null ? Results.NotFound() : Json(WithId(row, key));
}

bool Allowed(HttpContext ctx, string schemaId)
{
    var user = (JsonObject)ctx.Items["user"];
    return Schema(schemaId) != null
        && (user["schemaIds"] as JsonArray ?? new JsonArray()).Any(s => Long(s) == ParseLong(schemaId));
}

JsonObject Schema(string schemaId) =>
    ReadArray(Path.Combine(workDir, "schemas.json")).OfType<JsonObject>()
        .FirstOrDefault(s => schemaId != null && Long(s["schemaId"]) == ParseLong(schemaId));

IResult Denied(HttpContext ctx) =>
    Results.Json(new { error = "El usuario no tiene permisos sobre el esquema " + ctx.Request.Query["schemaId"] + "." }, statusCode: 403);

IResult UnknownEntity(string entity) => Results.Json(new { error = "Entidad desconocida: " + entity + "." }, statusCode: 404);

IResult SaveError(string error) => Json(new JsonObject { ["ok"] = false, ["newId"] = 0, ["error"] = error, ["parameter"] = null });

IResult Json(JsonNode node) => Results.Text(node.ToJsonString(wireOptions), "application/json; charset=utf-8");

JsonArray Rows(string entity) => ReadArray(Path.Combine(workDir, "entities", entity + ".json"));

void SaveRows(string entity, JsonArray rows) =>
    File.WriteAllText(Path.Combine(workDir, "entities", entity + ".json"), rows.ToJsonString(fileOptions));

static JsonArray ReadArray(string path) =>
    File.Exists(path) ? JsonNode.Parse(File.ReadAllText(path)).AsArray() : new JsonArray();

static async Task<JsonNode> ReadJson(HttpRequest req)
{
    try { return JsonNode.Parse(await new StreamReader(req.Body).ReadToEndAsync()); }
    catch (JsonException) { return null; }
}

static JsonObject Find(JsonArray rows, string key, string id) =>
    id == null ? null : rows.OfType<JsonObject>().FirstOrDefault(r => Matches(r[key], "=", id));

// "id" names the key column whatever the entity calls it.
static JsonNode Field(JsonObject row, string column, string key) => row[column == "id" ? key : column ?? ""];

static JsonObject WithId(JsonObject row, string key)
{
    var copy = row.DeepClone().AsObject();
    copy["id"] = row[key]?.DeepClone();
    return copy;
}

static IEnumerable<JsonObject> Children(JsonObject row) =>
    row.Select(p => p.Value).OfType<JsonArray>().SelectMany(a => a.OfType<JsonObject>());

static string Text(JsonNode node) =>
    node == null ? null
    : node is JsonValue v && v.GetValueKind() == JsonValueKind.String ? v.GetValue<string>()
    : node.ToJsonString();

static long? Long(JsonNode node) => ParseLong(Text(node));

static long? ParseLong(string text) =>
    decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal d) ? (long)d : null;

// Values compare as numbers, else as dates, else as text ignoring case; a missing value only
// equals a missing value.
static bool Matches(JsonNode field, string op, string value)
{
    string text = Text(field);
    if (text == null || value == null || text == "null")
    {
        bool same = (text == null || text == "null") && value == null;
        return op == "=" ? same : (op == "!=" || op == "<>") && !same;
    }
    int c;
    if (decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal a)
        && decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out decimal b))
        c = a.CompareTo(b);
    else if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime ta)
        && DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime tb))
        c = ta.CompareTo(tb);
    else
        c = string.Compare(text, value, StringComparison.OrdinalIgnoreCase);
    return op switch { "=" => c == 0, "!=" or "<>" => c != 0, ">" => c > 0, ">=" => c >= 0, "<" => c < 0, "<=" => c <= 0, _ => false };
}

static void CopyMissing(string from, string to)
{
    foreach (string file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
    {
        string target = Path.Combine(to, Path.GetRelativePath(from, file));
        if (File.Exists(target)) continue;
        Directory.CreateDirectory(Path.GetDirectoryName(target));
        File.Copy(file, target);
    }
}

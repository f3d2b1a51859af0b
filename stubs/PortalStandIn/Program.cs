// Stand-in for the portal REST server, written from the project's own client calls: 002
// TelvoliaService, MappingService and ReportService (base …/v2 plus /v1/<area>/<op>) and 010
// RestService (base …/v2/v1/). It listens on 127.0.0.1, checks the pellania_* headers against
// the credentials it was started with, keeps every document it is sent in memory (JSON keyed by
// id) and answers from that. Its contract is a test package (unpaid) unless a test posts another
// to the stand-in-only path /admin/contract.
//   dotnet run --project stubs/PortalStandIn -- --port 5080 --domain test --password secret [--user 1000] [--token T]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

var builder = WebApplication.CreateBuilder(args);
var cfg = builder.Configuration;
if (string.IsNullOrEmpty(cfg["domain"]) || string.IsNullOrEmpty(cfg["password"]))
{
	Console.Error.WriteLine("usage: PortalStandIn --port <port> --domain <domain> --password <password> [--user <user>] [--token <token>]");
	return 2;
}
builder.WebHost.UseUrls("http://127.0.0.1:" + (cfg["port"] ?? "5080"));
builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
var app = builder.Build();
var portal = new Portal(cfg["domain"], cfg["user"], cfg["password"], cfg["token"]);

// Stand-in-only paths, called by tests and never by the clients.
app.MapPost("/admin/contract", async (HttpContext ctx) => portal.SetContract(await Portal.ReadBody(ctx.Request)));
app.MapPost("/admin/templates/{area}", async (HttpContext ctx, string area) => portal.AddTemplate(area, ctx.Request.Query["template"], await Portal.ReadBody(ctx.Request)));
app.Map("/v2/v1/{**path}", async (HttpContext ctx, string path) => portal.Handle(ctx.Request, path ?? "", await Portal.ReadBody(ctx.Request)));
app.Run();
return 0;

sealed class Portal
{
	static readonly JsonNodeOptions CaseInsensitive = new JsonNodeOptions { PropertyNameCaseInsensitive = true };
	static readonly JsonSerializerOptions Plain = new JsonSerializerOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };
	static readonly Dictionary<string, string> QuotaOf = new Dictionary<string, string>
	{
		["britenex"] = "maxBriteNex", ["datalists"] = "maxDataLists", ["users"] = "maxUsers", ["groups"] = "maxGroups", ["reports"] = "maxReports"
	};

	readonly string _domain, _user, _password, _token;
	readonly object _gate = new object();
	readonly Dictionary<string, Store> _stores = new[] { "users", "groups", "colorschemes", "britenex", "reports", "datalists", "mappings", "results", "tasks" }
		.ToDictionary(a => a, a => new Store());
	readonly Dictionary<string, Store> _templates = new Dictionary<string, Store>();
	// App or task id -> ids of the users it is published to.
	readonly Dictionary<string, HashSet<string>> _published = new Dictionary<string, HashSet<string>>(StringComparer.OrdinalIgnoreCase);
	JsonObject _contract;

	public Portal(string domain, string user, string password, string token)
	{
		_domain = domain; _user = user; _password = password; _token = token;
		var now = DateTimeOffset.Now;
		_contract = new JsonObject(CaseInsensitive)
		{
			["id"] = Guid.NewGuid().ToString(), ["packageName"] = "Test", ["isTestPackage"] = true, ["period"] = "Monthly",
			["startDate"] = Time(now), ["nextPeriodDate"] = Time(now.AddDays(30)), ["createdAt"] = Time(now), ["modifiedAt"] = Time(now),
			["retention"] = 30, ["maxSpace"] = 100.0 * 1024 * 1024, ["maxBriteNex"] = 3, ["maxDataLists"] = 3, ["maxUsers"] = 3,
			["maxGroups"] = 3, ["maxReports"] = 10, ["features"] = new JsonArray()
		};
	}

	public static async Task<JsonNode> ReadBody(HttpRequest request)
	{
		if (!HttpMethods.IsPost(request.Method) && !HttpMethods.IsPut(request.Method)) return null;
		var text = await new StreamReader(request.Body).ReadToEndAsync();
		return string.IsNullOrWhiteSpace(text) ? null : JsonNode.Parse(text, CaseInsensitive);
	}

	public IResult SetContract(JsonNode body)
	{
		lock (_gate)
		{
			foreach (var p in body.AsObject().ToList()) _contract[p.Key] = p.Value?.DeepClone();
			return Results.Ok();
		}
	}

	public IResult AddTemplate(string area, string template, JsonNode body)
	{
		lock (_gate)
		{
			var store = Templates(area, template);
			return Json(JsonValue.Create(store.Add(body.AsObject())));
		}
	}

	public IResult Handle(HttpRequest request, string path, JsonNode body)
	{
		if (!Authorized(request.Headers)) return Error(401, "Invalid credentials.");
		var seg = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
		if (seg.Length == 0) return Error(404, "No area.");
		var area = seg[0].ToLowerInvariant();
		var op = seg.Length > 1 ? seg[1].ToLowerInvariant() : "";
		var a = seg.Skip(2).ToArray();
		var template = (string)request.Query["template"];
		lock (_gate)
		{
			switch (area, op)
			{
				case ("auth", "authenticate"):
					return Results.Ok();
				case ("contracts", "get"):
					return Json(Contract());
				case ("britenex", "reports"):
					area = "reports"; op = a.Length > 0 ? a[0].ToLowerInvariant() : ""; a = a.Skip(1).ToArray();
					if (op == "getall" && a.Length > 0) return Json(List(_stores["reports"].All().Where(d => Is(d, "appId", a[0]))));
					if (op == "get" && a.Length > 0) return Found(_stores["reports"].Get(a[0]), d => new JsonArray(d));
					break;
				case ("britenex" or "datalists", "templates"):
				case ("britenex", "listtemplates"):
					return Json(List(Templates(area, template).All()));
				case ("britenex", "gettemplate"):
					return Found(Templates(area, template).Get(At(a, 0)), d => d);
				case ("britenex" or "tasks", "publish" or "recall"):
					return Publish(op == "publish", At(a, 0), At(a, 1));
				case ("britenex" or "tasks", "users"):
					var ids = _published.TryGetValue(At(a, 0), out var set) ? set : new HashSet<string>();
					return Json(List(ids.Select(i => _stores["users"].Get(i)).Where(u => u != null)));
				case ("users", "me"):
					return Found(_stores["users"].Get(request.Headers["pellania_user"]), d => d);
				case ("tasks", "state"):
					return TaskState(At(a, 0), At(a, 1), At(a, 2));
				case ("tasks", "getbyreferenceid"):
					return Json(List(_stores["tasks"].All().Where(d => Is(d, "referenceId", At(a, 0)))));
				case ("tasks", "getidsbyreferenceid"):
					return Json(List(_stores["tasks"].All().Where(d => Is(d, "referenceId", At(a, 0))).Select(d => JsonValue.Create(Store.IdOf(d)))));
				case ("tasks", "get") when a.Length == 2:
					return Json(List(_stores["tasks"].Since(Date(a[0]), Date(a[1]))));
				case ("results", "listbyapp" or "getbyapp"):
					return Json(List(_stores["results"].Since(Date(At(a, 1)), DateTime.MaxValue).Where(d => Is(d, "appId", At(a, 0)))));
				case ("results", "get") when a.Length > 1 && new[] { "pdf", "csv", "excel" }.Any(f => a[1].Contains(f, StringComparison.OrdinalIgnoreCase)):
					return Error(501, "The portal stand-in renders no " + a[1] + " files.");
				case ("groups", "adduser" or "removeuser" or "addcapp" or "removecapp"):
					return Member(op, At(a, 0), At(a, 1));
			}
			return _stores.TryGetValue(area, out var store) ? Generic(area, store, op, a, body as JsonObject) : Error(404, "Unknown area " + area + ".");
		}
	}

	IResult Generic(string area, Store store, string op, string[] a, JsonObject body)
	{
		switch (op)
		{
			case "getall":
			case "listall":
				return Json(List(store.Since(a.Length > 0 ? Date(a[0]) : DateTime.MinValue, DateTime.MaxValue)));
			case "get":
				return Found(store.Get(At(a, 0)), d => d);
			case "timestamp":
				var entry = store.Find(At(a, 0));
				return entry == null ? Error(404, "Not found.") : Json(JsonValue.Create(Time(entry.Modified)));
			case "count":
				return Json(JsonValue.Create(store.Since(Date(At(a, 0)), a.Length > 1 ? Date(a[1]) : DateTime.MaxValue).Count()));
			case "add":
				if (body == null) return Error(400, "No document.");
				if (QuotaOf.TryGetValue(area, out var max) && store.Count >= (int)_contract[max])
					return Error(403, "The contract allows no more " + area + ".");
				return Json(JsonValue.Create(store.Add(body)));
			case "update":
			case "updatemeta":
				if (body == null) return Error(400, "No document.");
				var id = a.Length > 0 ? a[0] : Store.IdOf(body);
				return store.Update(id, body, op == "updatemeta") ? Results.Ok() : Error(404, "Not found.");
			case "delete":
				return store.Remove(At(a, 0)) ? Results.Ok() : Error(404, "Not found.");
		}
		return Error(404, "Unknown operation " + op + ".");
	}

	JsonObject Contract()
	{
		var c = (JsonObject)_contract.DeepClone();
		c["briteNex"] = _stores["britenex"].Count;
		c["dataLists"] = _stores["datalists"].Count;
		c["users"] = _stores["users"].Count;
		c["groups"] = _stores["groups"].Count;
		c["reports"] = _stores["reports"].Count;
		c["space"] = (double)_stores["britenex"].All().Sum(d => d.ToJsonString().Length);
		return c;
	}

	IResult Publish(bool publish, string id, string users)
	{
		if (_stores["britenex"].Find(id) == null && _stores["tasks"].Find(id) == null) return Error(404, "Not found.");
		if (!_published.TryGetValue(id, out var set)) _published[id] = set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		foreach (var user in (users ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
		{
			if (publish) set.Add(user); else set.Remove(user);
		}
		return Results.Ok();
	}

	IResult TaskState(string op, string id, string state)
	{
		var task = _stores["tasks"].Get(id);
		if (task == null) return Error(404, "Not found.");
		if (op == "get") return Json(JsonValue.Create((string)task["status"] ?? "New"));
		if (op != "update" || string.IsNullOrEmpty(state)) return Error(404, "Unknown operation.");
		task["status"] = state;
		_stores["tasks"].Update(id, task, false);
		return Results.Ok();
	}

	IResult Member(string op, string groupId, string memberId)
	{
		var group = _stores["groups"].Get(groupId);
		if (group == null) return Error(404, "Not found.");
		var key = op.EndsWith("user") ? "users" : "britenex";
		var list = (group[key] as JsonArray)?.Select(n => (string)n).Where(s => s != memberId).ToList() ?? new List<string>();
		if (op.StartsWith("add")) list.Add(memberId);
		group[key] = new JsonArray(list.Select(s => (JsonNode)s).ToArray());
		_stores["groups"].Update(groupId, group, false);
		return Results.Ok();
	}

	bool Authorized(IHeaderDictionary h)
	{
		string token = h["pellania_token"];
		if (!string.IsNullOrEmpty(token)) return _token != null && token == _token;
		return string.Equals(h["pellania_domain"], _domain, StringComparison.OrdinalIgnoreCase)
			&& h["pellania_password"] == _password
			&& (_user == null || h["pellania_user"] == _user);
	}

	Store Templates(string area, string template)
	{
		var key = area.ToLowerInvariant() + "|" + template;
		if (!_templates.TryGetValue(key, out var store)) _templates[key] = store = new Store();
		return store;
	}

	static string At(string[] a, int i) => i < a.Length ? a[i] : null;

	static bool Is(JsonObject d, string key, string value) => string.Equals(d[key]?.ToString(), value, StringComparison.OrdinalIgnoreCase);

	// The clients send dates in the sortable "s" form of their local clock.
	static DateTime Date(string s) => DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : DateTime.MinValue;

	public static string Time(DateTimeOffset t) => t.ToString("o", CultureInfo.InvariantCulture);

	static JsonArray List(IEnumerable<JsonNode> docs) => new JsonArray(docs.Select(d => d.DeepClone()).ToArray());

	static IResult Json(JsonNode node) => Results.Content(node.ToJsonString(Plain), "application/json");

	static IResult Found(JsonObject doc, Func<JsonObject, JsonNode> shape) => doc == null ? Error(404, "Not found.") : Json(shape((JsonObject)doc.DeepClone()));

	// The designer's post helper reads error bodies as XML and shows their text.
	static IResult Error(int status, string message) =>
		Results.Content("<Error>" + SecurityElement.Escape(message) + "</Error>", "application/xml", statusCode: status);
}

sealed class Store
{
	public sealed class Entry
	{
		public JsonObject Doc;
		public DateTimeOffset Modified;
	}

	readonly Dictionary<string, Entry> _items = new Dictionary<string, Entry>(StringComparer.OrdinalIgnoreCase);

	public int Count => _items.Count;

	public static string IdOf(JsonObject doc) =>
		Guid.TryParse(doc["id"]?.ToString(), out var id) && id != Guid.Empty ? id.ToString() : null;

	public IEnumerable<JsonObject> All() => _items.Values.Select(e => e.Doc);

	public IEnumerable<JsonObject> Since(DateTime from, DateTime to) =>
		_items.Values.Where(e => e.Modified.LocalDateTime >= from && e.Modified.LocalDateTime <= to).Select(e => e.Doc);

	// Users are also addressed by their login (userId).
	public Entry Find(string key) =>
		key == null ? null : _items.TryGetValue(key, out var e) ? e : _items.Values.FirstOrDefault(v => string.Equals(v.Doc["userId"]?.ToString(), key, StringComparison.OrdinalIgnoreCase));

	public JsonObject Get(string key) => Find(key)?.Doc;

	public string Add(JsonObject doc)
	{
		var id = IdOf(doc) ?? Guid.NewGuid().ToString();
		var now = DateTimeOffset.Now;
		doc["id"] = id;
		doc["createdAt"] = Portal.Time(now);
		Stamp(doc, now);
		_items[id] = new Entry { Doc = doc, Modified = now };
		return id;
	}

	// updatemeta keeps the stored fields that the new document leaves out.
	public bool Update(string key, JsonObject doc, bool merge)
	{
		var e = Find(key);
		if (e == null) return false;
		var now = DateTimeOffset.Now;
		if (merge || !ReferenceEquals(doc, e.Doc))
		{
			var target = merge ? e.Doc : doc;
			if (merge) foreach (var p in doc.ToList()) target[p.Key] = p.Value?.DeepClone();
			target["id"] = IdOf(e.Doc);
			target["createdAt"] = e.Doc["createdAt"]?.DeepClone();
			e.Doc = target;
		}
		Stamp(e.Doc, now);
		e.Modified = now;
		return true;
	}

	public bool Remove(string key)
	{
		var e = Find(key);
		return e != null && _items.Remove(IdOf(e.Doc));
	}

	static void Stamp(JsonObject doc, DateTimeOffset now)
	{
		doc["modifiedAt"] = Portal.Time(now);
		doc["serverTimeStamp"] = Portal.Time(now);
	}
}

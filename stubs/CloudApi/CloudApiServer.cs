// STAND-IN: a small replacement for the access-control cloud API, which these machines cannot reach.
// It answers, from records kept in memory, exactly the REST calls that ApiManager (004) makes,
// in the JSON shapes of BLL.vb, dsApi.vb and the element classes. Start: mono CloudApi.exe <port>
// Like the cloud, it keeps each site key's records apart: a token is issued for one site_key and reaches only that site.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace CloudApi
{
    public class CloudApiServer
    {
        public readonly string BaseUrl;
        // One set of the seven tables per site key; a Bearer call works on the tables of its token's site.
        private readonly Dictionary<string, Dictionary<string, SortedDictionary<int, JObject>>> sites = new Dictionary<string, Dictionary<string, SortedDictionary<int, JObject>>>();
        private static readonly string[] tableNames = { "accesslevels", "users", "units", "cards", "userstounits", "cardstounits", "userstoaccesslevels" };
        private Dictionary<string, SortedDictionary<int, JObject>> tables;
        public readonly List<JObject> ProcessData = new List<JObject>();
        public readonly List<JObject> ProcessResults = new List<JObject>();
        private readonly Dictionary<string, int> lastIds = new Dictionary<string, int>();
        private readonly Dictionary<string, string> tokens = new Dictionary<string, string>();
        private readonly HttpListener listener = new HttpListener();
        private readonly object locker = new object();

        public CloudApiServer(int port)
        {
            BaseUrl = "http://127.0.0.1:" + port;
            listener.Prefixes.Add(BaseUrl + "/");
            foreach (string name in tableNames) lastIds[name] = 0;
        }

        /// <summary>The tables of a site key; a site key seen for the first time starts with empty tables.</summary>
        public Dictionary<string, SortedDictionary<int, JObject>> TablesOf(string siteKey)
        {
            lock (locker)
            {
                if (!sites.TryGetValue(siteKey, out var site))
                    sites[siteKey] = site = tableNames.ToDictionary(name => name, name => new SortedDictionary<int, JObject>());
                return site;
            }
        }

        public static void Main(string[] args)
        {
            var server = new CloudApiServer(args.Length > 0 ? int.Parse(args[0]) : 8700);
            server.Start();
            Console.WriteLine("Cloud API stand-in listening on " + server.BaseUrl + "/");
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch { return; }
                    Answer(context);
                }
            }) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Close();
        }

        private void Answer(HttpListenerContext context)
        {
            int status = 200;
            JToken answer;
            try
            {
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                string[] path = context.Request.Url.AbsolutePath.Trim('/').Split('/').Skip(1).Select(Uri.UnescapeDataString).ToArray();
                lock (locker)
                {
                    answer = Route(context.Request.HttpMethod, path, context.Request.Headers["Authorization"] ?? "", body, ref status);
                }
            }
            catch (KeyNotFoundException ex)
            {
                status = 400;
                answer = new JObject { ["error"] = "not_found", ["error_description"] = ex.Message };
            }
            catch (Exception ex)
            {
                status = 500;
                answer = new JObject { ["error"] = "server_error", ["error_description"] = ex.Message };
            }
            byte[] bytes = Encoding.UTF8.GetBytes(answer?.ToString(Newtonsoft.Json.Formatting.None) ?? "null");
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private JToken Route(string method, string[] path, string auth, string body, ref int status)
        {
            var a = new List<string>();
            bool Is(string pattern)
            {
                string[] parts = pattern.Split(' ');
                string[] segments = parts[1].Split('/');
                a.Clear();
                if (parts[0] != method || segments.Length != path.Length) return false;
                for (int i = 0; i < segments.Length; i++)
                {
                    if (segments[i] == "*") a.Add(path[i]);
                    else if (segments[i] != path[i]) return false;
                }
                return true;
            }
            JObject Body() => JObject.Parse(body);
            JObject Done(long resultCode) => new JObject { ["ResultCode"] = resultCode, ["ResultDesc"] = "OK" };

            if (Is("POST authtoken"))
            {
                var form = body.Split('&').Select(p => p.Split(new[] { '=' }, 2)).ToDictionary(p => WebUtility.UrlDecode(p[0]), p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : "");
                // Only the "Basic " prefix of the Authorization header is checked. The client id
                // and secret after it are never decoded or compared, so any credentials pass. An
                // OAuth 2.0 token endpoint, whose invalid_client error and
                // access_token/token_type/expires_in reply this follows, authenticates the client
                // and refuses wrong credentials.
                if (!auth.StartsWith("Basic ") || !form.ContainsKey("site_key") || form["site_key"] == "" || (form.ContainsKey("oper_token") && !IsOperatorToken(form["oper_token"])))
                {
                    status = 401;
                    return new JObject { ["error"] = "invalid_client", ["error_description"] = "Missing client credentials, site key or operator token" };
                }
                string token = Guid.NewGuid().ToString("N");
                tokens[token] = form["site_key"];
                // The reply promises a 3600-second lifetime, but the stub keeps each token until
                // the process stops and never checks its age. A Bearer token therefore keeps
                // working past the hour, unlike an OAuth 2.0 server, where an expired token is
                // refused.
                return new JObject { ["access_token"] = token, ["token_type"] = "bearer", ["expires_in"] = 3600 };
            }
            if (Is("GET sites/getendpoints/*"))
            {
                if (!auth.StartsWith("Basic "))
                {
                    status = 401;
                    return new JObject { ["error"] = "invalid_client", ["error_description"] = "Missing client credentials" };
                }
                return new JObject { ["SiteKey"] = a[0], ["SLSyncAPIEndpoint"] = BaseUrl };
            }
            // The scheme names are matched case-sensitively against "Bearer " here and "Basic "
            // above. HTTP authentication schemes are case-insensitive, so a header written as
            // "bearer x" is refused here although a standard server would accept it.
            if (!auth.StartsWith("Bearer ") || !tokens.TryGetValue(auth.Substring(7), out string siteKey))
            {
                status = 401;
                return new JObject { ["error"] = "invalid_token", ["error_description"] = "Unknown bearer token" };
            }
            tables = TablesOf(siteKey);

            if (Is("GET */mod/0.0/*") && tables.ContainsKey(a[0]))
            {
                var table = tables[a[0]];
                var page = table.Values.Where(r => (int)r["ObjectID"] >= int.Parse(a[1])).Take(100).Select(r => (JObject)r.DeepClone()).ToList();
                if (page.Count == 0) return null;
                int next = (int)page.Last()["ObjectID"] + 1;
                page.ForEach(r => { r["NextStartId"] = next; r["TotalObjects"] = table.Count; });
                return new JArray(page);
            }
            if (Is("POST accesslevels"))
            {
                var b = Body();
                return Done(Add("accesslevels", new JObject { ["AccessLevelDescription"] = b["AccessLevelDescription"], ["RequiredLevel"] = b["RequiredLevel"] ?? 0, ["InterfaceZone"] = b["InterfaceZone"] ?? 0 }));
            }
            if (Is("POST cards"))
            {
                var card = Body();
                card["UserId"] = card["UserId"]?.Type == JTokenType.Integer ? card["UserId"] : 0;
                return Done(Add("cards", card));
            }
            if (Is("POST units/add"))
            {
                var b = Body();
                return Done(Add("units", new JObject { ["UnitName"] = b["UnitName"], ["AccessArea"] = (string)b["AccessAreaId"] ?? "", ["IsRented"] = false, ["IsSuspended"] = false }));
            }
            if (Is("POST users/add"))
            {
                int id = Add("users", new JObject { ["FirstName"] = "", ["LastName"] = "", ["IsSuspended"] = false, ["HomePhone"] = "", ["MobilePhone"] = "", ["WorkPhone"] = "", ["EmailAddress"] = "" });
                EditUser(id, Body());
                return Done(id);
            }
            if (Is("PUT users/edit/*"))
            {
                EditUser(Find("users", a[0]), Body());
                return Done(0);
            }
            if (Is("PUT cards/*"))
            {
                var card = tables["cards"][Find("cards", a[0])];
                foreach (var p in Body().Properties()) card[p.Name] = p.Value;
                return Done(0);
            }
            if (Is("POST users/*/suspended/*"))
            {
                tables["users"][Find("users", a[0])]["IsSuspended"] = a[1] == "true";
                return Done(0);
            }
            if (Is("POST units/*/suspended/*"))
            {
                tables["units"][Find("units", a[0])]["IsSuspended"] = a[1] == "True";
                return Done(0);
            }
            if (Is("POST units/rent/*"))
            {
                var unit = tables["units"].Values.FirstOrDefault(u => (string)u["UnitName"] == a[0]) ?? throw new KeyNotFoundException("Unit " + a[0]);
                var b = Body();
                int userId = Find("users", (string)b["StorLogixId"]);
                int unitId = (int)unit["ObjectID"];
                Unlink("userstounits", l => (int)l["UnitId"] == unitId && (int)l["UserNumber"] == 1);
                Add("userstounits", new JObject { ["UserId"] = userId, ["UnitId"] = unitId, ["UserNumber"] = 1 });
                if (b["AccessCode"] != null) GiveCard(userId, (long)b["AccessCode"]);
                unit["IsRented"] = true;
                return Done(0);
            }
            if (Is("PUT units/*/tousers/*"))
            {
                int unitId = Find("units", a[0]), userId = Find("users", a[1]);
                var links = tables["userstounits"].Values.Where(l => (int)l["UnitId"] == unitId).ToList();
                if (!links.Any(l => (int)l["UserId"] == userId))
                    Add("userstounits", new JObject { ["UserId"] = userId, ["UnitId"] = unitId, ["UserNumber"] = Math.Max(2, links.Select(l => (int)l["UserNumber"] + 1).DefaultIfEmpty(2).Max()) });
                return Done(0);
            }
            if (Is("DELETE units/*/tousers/*"))
            {
                int unitId = Find("units", a[0]), userId = Find("users", a[1]);
                Unlink("userstounits", l => (int)l["UnitId"] == unitId && (int)l["UserId"] == userId);
                return Done(0);
            }
            if (Is("DELETE units/*/vacate"))
            {
                int unitId = Find("units", a[0]);
                Unlink("userstounits", l => (int)l["UnitId"] == unitId);
                tables["units"][unitId]["IsRented"] = false;
                tables["units"][unitId]["IsSuspended"] = false;
                return Done(0);
            }
            if (Is("PUT cards/*/tounits/*"))
            {
                int cardId = Find("cards", a[0]), unitId = Find("units", a[1]);
                if (!tables["cardstounits"].Values.Any(l => (int)l["CardId"] == cardId && (int)l["UnitId"] == unitId))
                    Add("cardstounits", new JObject { ["CardId"] = cardId, ["UnitId"] = unitId });
                return Done(0);
            }
            if (Is("DELETE cards/*"))
            {
                RemoveCard(Find("cards", a[0]));
                return Done(0);
            }
            if (Is("DELETE users/*"))
            {
                int userId = Find("users", a[0]);
                tables["cards"].Values.Where(c => (int)c["UserId"] == userId).Select(c => (int)c["ObjectID"]).ToList().ForEach(RemoveCard);
                Unlink("userstounits", l => (int)l["UserId"] == userId);
                Unlink("userstoaccesslevels", l => (int)l["UserId"] == userId);
                tables["users"].Remove(userId);
                return Done(0);
            }
            if (Is("DELETE users/*/accesslevels/*"))
            {
                int userId = Find("users", a[0]), levelId = Find("accesslevels", a[1]);
                Unlink("userstoaccesslevels", l => (int)l["UserId"] == userId && (int)l["AccessLevelId"] == levelId);
                return Done(0);
            }
            if (Is("GET users/*/cards"))
            {
                int userId = Find("users", a[0]);
                return new JArray(tables["cards"].Values.Where(c => (int)c["UserId"] == userId));
            }
            if (Is("POST sites/processData"))
            {
                ProcessData.Add(Body());
                return Done(0);
            }
            if (Is("POST sites/processResult"))
            {
                ProcessResults.Add(Body());
                return Done(0);
            }
            status = 404;
            return new JObject { ["error"] = "not_found", ["error_description"] = method + " " + string.Join("/", path) };
        }

        // An operator token is "SiteCode:Username:Password" in Base64.
        private static bool IsOperatorToken(string token)
        {
            try { return Encoding.UTF8.GetString(Convert.FromBase64String(token)).Split(':').Length >= 3; }
            catch (FormatException) { return false; }
        }

        private int Add(string table, JObject record)
        {
            int id = ++lastIds[table];
            record["ObjectID"] = id;
            record["WasDeleted"] = false;
            tables[table][id] = record;
            return id;
        }

        private int Find(string table, string id)
        {
            if (int.TryParse(id, out int key) && tables[table].ContainsKey(key)) return key;
            throw new KeyNotFoundException(table + " " + id);
        }

        private void Unlink(string table, Func<JObject, bool> which)
        {
            foreach (int id in tables[table].Values.Where(which).Select(l => (int)l["ObjectID"]).ToList()) tables[table].Remove(id);
        }

        private void RemoveCard(int cardId)
        {
            Unlink("cardstounits", l => (int)l["CardId"] == cardId);
            tables["cards"].Remove(cardId);
        }

        private void GiveCard(int userId, long cardNumber)
        {
            if (!tables["cards"].Values.Any(c => (int)c["UserId"] == userId && (long)c["CardNumber"] == cardNumber))
                Add("cards", new JObject { ["CardNumber"] = cardNumber, ["UserId"] = userId, ["CardName"] = "", ["CardDescription"] = "", ["IsPermanent"] = true });
        }

        // Takes the fields of clsUserExtended or clsUser that the body holds.
        private void EditUser(int userId, JObject b)
        {
            var user = tables["users"][userId];
            foreach (string name in new[] { "FirstName", "LastName", "HomePhone", "MobilePhone", "WorkPhone", "EmailAddress", "PayXpressEligible", "EasyCodeEligible", "IsSuspended" })
                if (b[name] != null) user[name] = b[name];
            if (b["Suspended"] != null) user["IsSuspended"] = b["Suspended"];
            user["UserName"] = user["FirstName"] + " " + user["LastName"];
            if (b["AccessCode"] != null) GiveCard(userId, (long)b["AccessCode"]);
            var level = tables["accesslevels"].Values.FirstOrDefault(l => b["TimeZone"] != null && (int)l["InterfaceZone"] == (int)b["TimeZone"]);
            if (level != null && !tables["userstoaccesslevels"].Values.Any(l => (int)l["UserId"] == userId && (int)l["AccessLevelId"] == (int)level["ObjectID"]))
                Add("userstoaccesslevels", new JObject { ["UserId"] = userId, ["AccessLevelId"] = level["ObjectID"] });
        }
    }
}

// PowerOffice Go's REST API as the PowerOffice Go integration calls it for a journal, under
// /poweroffice/: a bearer token for the client key (POST OAuth/token, client credentials), then the
// general ledger accounts, departments and projects, customers by code, and cash journal vouchers
// (POST Voucher/CashJournalVoucher), which must balance and name accounts of the client, and their
// reversal. A client (one per client key) starts with no accounts; a test adds them through Client.
// Answers are {success, data, validation} as PowerOffice Go gives them. Kept in memory per run.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace IntegrationServer
{
    /// <summary>
    /// Answers PowerOffice Go calls from memory. Handle turns Basic credentials into a bearer token
    /// mapped to the client key, which is the part after the colon. Under a lock on that key's
    /// PowerOfficeClient, it serves and adds records and passes a cash journal voucher to
    /// PostVoucher. PostVoucher stores the voucher only when every line names a known code and the
    /// amounts sum to zero. A reversal removes the stored voucher. Clients sit in a static
    /// dictionary shared by every PowerOffice instance, while tokens belong to one instance.
    /// </summary>
    public class PowerOffice
    {
        public class PowerOfficeClient
        {
            public readonly Dictionary<int, string> Accounts = new Dictionary<int, string>();
            public readonly List<string> Departments = new List<string>();
            public readonly List<string> Projects = new List<string>();
            public readonly List<long> Customers = new List<long>();
            public readonly Dictionary<string, Dictionary<string, object>> Vouchers = new Dictionary<string, Dictionary<string, object>>();
        }

        private static readonly Dictionary<string, PowerOfficeClient> clients = new Dictionary<string, PowerOfficeClient>();
        private readonly Dictionary<string, string> tokens = new Dictionary<string, string>();
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The client of a client key, made when first asked for.</summary>
        public static PowerOfficeClient Client(string clientKey)
        {
            lock (clients)
            {
                PowerOfficeClient client;
                if (!clients.TryGetValue(clientKey, out client)) clients[clientKey] = client = new PowerOfficeClient();
                return client;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring("/poweroffice/".Length).ToLowerInvariant();
            string body;
            using (var reader = new StreamReader(request.InputStream)) body = reader.ReadToEnd();
            string auth = request.Headers["Authorization"] ?? string.Empty;
            if (path == "oauth/token" && request.HttpMethod == "POST")
            {
                string clientKey = null;
                if (auth.StartsWith("Basic "))
                {
                    string[] pair = Encoding.ASCII.GetString(Convert.FromBase64String(auth.Substring(6))).Split(new[] { ':' }, 2);
                    if (pair.Length == 2 && pair[0].Length > 0 && pair[1].Length > 0) clientKey = pair[1];
                }
                if (clientKey == null || !body.Contains("grant_type=client_credentials"))
                {
                    Program.Reply(context, 400, "application/json", Json.Serialize(new { error = "invalid_client" }));
                    return;
                }
                string token = Guid.NewGuid().ToString("N");
                // A token is never removed, so it stays valid for the whole run even though
                // expires_in says 1200 seconds, unlike PowerOffice Go, whose tokens lapse after
                // their stated lifetime.
                lock (tokens) tokens[token] = clientKey;
                Program.Reply(context, 200, "application/json", Json.Serialize(new { access_token = token, token_type = "bearer", expires_in = 1200 }));
                return;
            }
            string key = null;
            if (auth.StartsWith("Bearer ")) lock (tokens) tokens.TryGetValue(auth.Substring(7), out key);
            if (key == null)
            {
                Program.Reply(context, 401, "application/json", Json.Serialize(new { success = false }));
                return;
            }
            PowerOfficeClient client = Client(key);
            lock (client)
            {
                if (request.HttpMethod == "GET" && path == "generalledgeraccount")
                    Answer(context, client.Accounts.Select(a => new { Code = a.Key, Name = a.Value, IsVatCodeLockedAfterPosting = false, VatCode = "0" }).ToList());
                else if (request.HttpMethod == "GET" && path == "department")
                    Answer(context, client.Departments.Select(d => new { Code = d, IsActive = true, Name = d }).ToList());
                else if (request.HttpMethod == "GET" && path == "project")
                    Answer(context, client.Projects.Select(p => new { Code = p, Name = p }).ToList());
                else if (request.HttpMethod == "POST" && path == "project")
                {
                    var project = (Dictionary<string, object>)Json.DeserializeObject(body);
                    client.Projects.Add(Convert.ToString(project["Code"], CultureInfo.InvariantCulture));
                    Answer(context, project);
                }
                else if (request.HttpMethod == "GET" && path == "customer")
                {
                    string filter = request.QueryString["$filter"] ?? string.Empty;
                    Answer(context, client.Customers.Where(c => filter == string.Empty || filter == "(Code eq " + c + ")").Select(c => new { code = c }).ToList());
                }
                else if (request.HttpMethod == "POST" && path == "customer")
                {
                    var customer = (Dictionary<string, object>)Json.DeserializeObject(body);
                    client.Customers.Add(Convert.ToInt64(customer["code"], CultureInfo.InvariantCulture));
                    Answer(context, customer);
                }
                else if (request.HttpMethod == "POST" && path == "voucher/cashjournalvoucher")
                    PostVoucher(context, client, (Dictionary<string, object>)Json.DeserializeObject(body));
                else if (request.HttpMethod == "POST" && path.StartsWith("voucher/outgoinginvoicevoucher/reverse/"))
                {
                    string id = path.Substring("voucher/outgoinginvoicevoucher/reverse/".Length);
                    if (client.Vouchers.Remove(id)) Answer(context, new { id });
                    else Refuse(context, "Voucher " + id + " not found");
                }
                else
                    Program.Reply(context, 404, "application/json", Json.Serialize(new { success = false }));
            }
        }

        /// <summary>Saves a cash journal voucher whose lines balance and name the client's accounts.</summary>
        private static void PostVoucher(HttpListenerContext context, PowerOfficeClient client, Dictionary<string, object> voucher)
        {
            var lines = ((voucher.ContainsKey("lines") ? voucher["lines"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
            if (lines.Count == 0)
            {
                Refuse(context, "The voucher has no lines");
                return;
            }
            decimal sum = 0;
            foreach (var line in lines)
            {
                int account = Convert.ToInt32(line["accountCode"], CultureInfo.InvariantCulture);
                if (!client.Accounts.ContainsKey(account) && !client.Customers.Contains(account))
                {
                    Refuse(context, "Account " + account + " does not exist");
                    return;
                }
                sum += Convert.ToDecimal(line["amount"], CultureInfo.InvariantCulture);
            }
            if (sum != 0)
            {
                Refuse(context, "The voucher does not balance: " + sum.ToString(CultureInfo.InvariantCulture));
                return;
            }
            string id = Guid.NewGuid().ToString();
            voucher["id"] = id;
            client.Vouchers[id] = voucher;
            Answer(context, voucher);
        }

        private static void Answer(HttpListenerContext context, object data)
        {
            Program.Reply(context, 200, "application/json; charset=utf-8", Json.Serialize(new { success = true, data }));
        }

        private static void Refuse(HttpListenerContext context, string summary)
        {
            Program.Reply(context, 400, "application/json; charset=utf-8",
                Json.Serialize(new { success = false, validation = new { summary, exception = string.Empty } }));
        }
    }
}

// Uni Economy's API (Uni Micro and the banks' editions of it) as the Uni integration calls it for a
// journal, under /uni/: a bearer token for a refresh token (POST connect/token, which also hands out
// the next refresh token), then under api/ the user's companies (GET init/companies) and, for the
// company named by the CompanyKey header, accounts and VAT types by number (GET biz/accounts,
// biz/vattypes with a "X eq N" filter) and journal entry drafts (POST biz/journalentries), whose
// entries must balance and name accounts of the company. A user (one per first refresh token) has
// one company with the standard VAT types and no accounts; a test adds accounts through User.
// Kept in memory per run.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;
using System.Web.Script.Serialization;

namespace IntegrationServer
{
    public class UniMicro
    {
        public class UniUser
        {
            public readonly string CompanyKey = Guid.NewGuid().ToString();
            public string OrganizationNumber = "999999999";
            public readonly Dictionary<long, long> Accounts = new Dictionary<long, long>();
            public readonly Dictionary<string, long> VatTypes = new Dictionary<string, long>();
            public readonly List<Dictionary<string, object>> Entries = new List<Dictionary<string, object>>();

            public UniUser()
            {
                foreach (string vat in new[] { "0", "1", "3", "5", "6", "11", "13", "31", "33" }) VatTypes[vat] = VatTypes.Count + 1;
            }

            /// <summary>Adds an account by its number; returns its ID.</summary>
            public long AddAccount(long accountNumber)
            {
                long id;
                if (!Accounts.TryGetValue(accountNumber, out id)) Accounts[accountNumber] = id = 100 + Accounts.Count;
                return id;
            }
        }

        private static readonly Dictionary<string, UniUser> users = new Dictionary<string, UniUser>();
        private readonly Dictionary<string, UniUser> refreshTokens = new Dictionary<string, UniUser>();
        private readonly Dictionary<string, UniUser> accessTokens = new Dictionary<string, UniUser>();
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The user first reached with this refresh token, made when first asked for.</summary>
        public static UniUser User(string refreshToken)
        {
            lock (users)
            {
                UniUser user;
                if (!users.TryGetValue(refreshToken, out user)) users[refreshToken] = user = new UniUser();
                return user;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring("/uni/".Length).ToLowerInvariant().TrimEnd('/');
            string body;
            using (var reader = new StreamReader(request.InputStream)) body = reader.ReadToEnd();
            if (path == "connect/token" && request.HttpMethod == "POST")
            {
                var form = HttpUtility.ParseQueryString(body);
                string refreshToken = form["refresh_token"];
                if (form["grant_type"] != "refresh_token" || string.IsNullOrEmpty(refreshToken))
                {
                    Program.Reply(context, 400, "application/json", Json.Serialize(new { error = "invalid_grant", error_description = "A refresh token is required" }));
                    return;
                }
                lock (refreshTokens)
                {
                    UniUser user;
                    if (!refreshTokens.TryGetValue(refreshToken, out user)) user = User(refreshToken);
                    refreshTokens.Remove(refreshToken);
                    string next = Guid.NewGuid().ToString("N"), access = Guid.NewGuid().ToString("N");
                    refreshTokens[next] = user;
                    accessTokens[access] = user;
                    Program.Reply(context, 200, "application/json", Json.Serialize(new { access_token = access, refresh_token = next, token_type = "Bearer" }));
                }
                return;
            }
            string auth = request.Headers["Authorization"] ?? string.Empty;
            UniUser u = null;
            if (auth.StartsWith("Bearer ")) lock (refreshTokens) accessTokens.TryGetValue(auth.Substring(7), out u);
            if (u == null)
            {
                Program.Reply(context, 401, "application/json", Json.Serialize(new { Message = "Unauthorized" }));
                return;
            }
            lock (u)
            {
                if (request.HttpMethod == "GET" && path == "api/init/companies")
                {
                    Answer(context, 200, new[] { new { Name = "Firma", Key = u.CompanyKey, OrganizationNumber = u.OrganizationNumber } });
                    return;
                }
                if (request.Headers["CompanyKey"] != u.CompanyKey)
                {
                    Answer(context, 400, new { Message = "Unknown company" });
                    return;
                }
                string number = Filter(request.QueryString["filter"]);
                if (request.HttpMethod == "GET" && path == "api/biz/accounts")
                {
                    long n;
                    long.TryParse(number, out n);
                    Answer(context, 200, u.Accounts.Where(a => a.Key == n).Select(a => new { ID = a.Value, AccountNumber = a.Key }).ToList());
                }
                else if (request.HttpMethod == "GET" && path == "api/biz/vattypes")
                    Answer(context, 200, u.VatTypes.Where(v => v.Key == number).Select(v => new { ID = v.Value, VatCode = v.Key }).ToList());
                else if (request.HttpMethod == "POST" && path == "api/biz/journalentries")
                    PostEntries(context, u, ((IEnumerable)Json.DeserializeObject(body)).Cast<Dictionary<string, object>>().ToList());
                else
                    Answer(context, 404, new { Message = "Not served: " + request.HttpMethod + " " + path });
            }
        }

        /// <summary>The value of a filter such as "accountnumber eq 3000" or "VatCode eq 5".</summary>
        private static string Filter(string filter)
        {
            if (string.IsNullOrEmpty(filter)) return null;
            int i = filter.IndexOf(" eq ", StringComparison.OrdinalIgnoreCase);
            return i < 0 ? null : filter.Substring(i + 4).Trim().Trim('\'');
        }

        /// <summary>Saves the journal entry drafts when each balances and names the company's accounts.</summary>
        private static void PostEntries(HttpListenerContext context, UniUser user, List<Dictionary<string, object>> entries)
        {
            foreach (var entry in entries)
            {
                var lines = ((entry.ContainsKey("DraftLines") ? entry["DraftLines"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
                decimal sum = 0;
                foreach (var line in lines)
                {
                    long accountId = Convert.ToInt64(line["AccountId"], CultureInfo.InvariantCulture);
                    if (!user.Accounts.ContainsValue(accountId))
                    {
                        Answer(context, 400, new { Message = "Account " + accountId + " does not exist" });
                        return;
                    }
                    sum += Convert.ToDecimal(line["Amount"], CultureInfo.InvariantCulture);
                }
                if (lines.Count == 0 || sum != 0)
                {
                    Answer(context, 400, new { Message = "Journal entry " + entry["Description"] + " does not balance" });
                    return;
                }
            }
            user.Entries.AddRange(entries);
            Answer(context, 200, entries);
        }

        private static void Answer(HttpListenerContext context, int status, object body)
        {
            Program.Reply(context, status, "application/json; charset=utf-8", Json.Serialize(body));
        }
    }
}

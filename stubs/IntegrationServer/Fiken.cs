// Fiken's API as the Fiken integration calls it for a journal, under /fiken/: a bearer token for a
// refresh token (POST oauth/token, which also hands out the next refresh token), then under api/v2/
// the user's companies (GET companies) and, for the chosen company, general journal entries
// (POST companies/{slug}/generalJournalEntries), whose entries must balance and name accounts of
// the company. A user (one per first refresh token) has one company, with the API module on and
// no accounts; a test adds accounts or turns the module off through User. Kept in memory per run.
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
    /// <summary>
    /// Answers Fiken's token, companies and journal calls from memory. Handle swaps a refresh token
    /// for a new access token and refresh token pair, kept in this instance's dictionaries. It then
    /// finds the bearer token's FikenUser and, under a lock on that user, either lists its one
    /// company or passes the posted JSON to PostEntries. PostEntries checks every entry before it
    /// stores any of them. Users sit in a static dictionary, so every Fiken instance shares them.
    /// </summary>
    public class Fiken
    {
        public class FikenUser
        {
            public string Slug = "firma-" + Guid.NewGuid().ToString("N").Substring(0, 8);
            public string OrganizationNumber = "999999999";
            public bool HasApiAccess = true;
            public readonly HashSet<string> Accounts = new HashSet<string>();
            public readonly List<Dictionary<string, object>> Entries = new List<Dictionary<string, object>>();
        }

        private static readonly Dictionary<string, FikenUser> users = new Dictionary<string, FikenUser>();
        private readonly Dictionary<string, FikenUser> refreshTokens = new Dictionary<string, FikenUser>();
        private readonly Dictionary<string, FikenUser> accessTokens = new Dictionary<string, FikenUser>();
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The user first reached with this refresh token, made when first asked for.</summary>
        public static FikenUser User(string refreshToken)
        {
            lock (users)
            {
                FikenUser user;
                if (!users.TryGetValue(refreshToken, out user)) users[refreshToken] = user = new FikenUser();
                return user;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring("/fiken/".Length);
            string body;
            using (var reader = new StreamReader(request.InputStream)) body = reader.ReadToEnd();
            if (path == "oauth/token" && request.HttpMethod == "POST")
            {
                var form = HttpUtility.ParseQueryString(body);
                string refreshToken = form["refresh_token"];
                if (form["grant_type"] != "refresh_token" || string.IsNullOrEmpty(refreshToken))
                {
                    Error(context, 400, "invalid_grant", "A refresh token is required");
                    return;
                }
                lock (refreshTokens)
                {
                    FikenUser user;
                    // An unknown refresh token is accepted here and gets a new user, unlike
                    // Fiken's OAuth endpoint, which refuses it with invalid_grant.
                    if (!refreshTokens.TryGetValue(refreshToken, out user)) user = User(refreshToken);
                    refreshTokens.Remove(refreshToken);
                    string next = Guid.NewGuid().ToString("N"), access = Guid.NewGuid().ToString("N");
                    refreshTokens[next] = user;
                    // An access token here is never dropped and stays valid for the whole run,
                    // while Fiken's access tokens expire.
                    accessTokens[access] = user;
                    Program.Reply(context, 200, "application/json", Json.Serialize(new { access_token = access, refresh_token = next, token_type = "bearer" }));
                }
                return;
            }
            string auth = request.Headers["Authorization"] ?? string.Empty;
            FikenUser u = null;
            if (auth.StartsWith("Bearer ")) lock (refreshTokens) accessTokens.TryGetValue(auth.Substring(7), out u);
            if (u == null)
            {
                Error(context, 401, "unauthorized", "No valid token");
                return;
            }
            path = path.TrimEnd('/');
            lock (u)
            {
                if (request.HttpMethod == "GET" && path == "api/v2/companies")
                    Program.Reply(context, 200, "application/json", Json.Serialize(new[] {
                        new { name = "Firma", slug = u.Slug, organizationNumber = u.OrganizationNumber, hasApiAccess = u.HasApiAccess } }));
                else if (request.HttpMethod == "POST" && path == "api/v2/companies/" + u.Slug + "/generalJournalEntries")
                    PostEntries(context, u, (Dictionary<string, object>)Json.DeserializeObject(body));
                else
                    Error(context, 404, "not_found", request.HttpMethod + " " + path);
            }
        }

        /// <summary>Saves the journal entries when each balances and names the company's accounts.</summary>
        private static void PostEntries(HttpListenerContext context, FikenUser user, Dictionary<string, object> request)
        {
            if (!user.HasApiAccess)
            {
                Error(context, 403, "forbidden", "The API module is not active");
                return;
            }
            var entries = ((request.ContainsKey("journalEntries") ? request["journalEntries"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
            foreach (var entry in entries)
            {
                var lines = ((entry.ContainsKey("lines") ? entry["lines"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
                long sum = 0;
                foreach (var line in lines)
                {
                    foreach (string side in new[] { "debitAccount", "creditAccount" })
                    {
                        string account = line.ContainsKey(side) ? line[side] as string : null;
                        if (!string.IsNullOrEmpty(account) && !user.Accounts.Contains(account))
                        {
                            Error(context, 400, "invalid_request", "Account " + account + " does not exist");
                            return;
                        }
                    }
                    sum += Convert.ToInt64(line["amount"], CultureInfo.InvariantCulture);
                }
                if (lines.Count == 0 || sum != 0)
                {
                    Error(context, 400, "invalid_request", "Journal entry " + entry["description"] + " does not balance");
                    return;
                }
            }
            user.Entries.AddRange(entries);
            context.Response.Headers["Location"] = "/api/v2/companies/" + user.Slug + "/generalJournalEntries/" + user.Entries.Count;
            Program.Reply(context, 201, "application/json", string.Empty);
        }

        private static void Error(HttpListenerContext context, int status, string error, string description)
        {
            Program.Reply(context, status, "application/json", Json.Serialize(new { error, error_description = description }));
        }
    }
}

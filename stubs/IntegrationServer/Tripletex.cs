// Tripletex's REST API (v2) as the Tripletex integration calls it for a journal, under
// /tripletex/v2/: a session token for the employee token (PUT token/session/:create), then, with
// the token as basic-auth password, the chart of accounts (GET ledger/account), VAT types
// (GET ledger/vatType), departments, projects and customers by number, and vouchers
// (POST ledger/voucher), which must balance and name accounts of the company. A company (one per
// employee token) starts with Tripletex's standard VAT types and no accounts; a test adds them
// through Company. Kept in memory per run.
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
    public class Tripletex
    {
        public class TripletexCompany
        {
            public readonly Dictionary<string, Dictionary<string, long>> Lists = new Dictionary<string, Dictionary<string, long>>();
            public readonly List<Dictionary<string, object>> Vouchers = new List<Dictionary<string, object>>();

            public TripletexCompany()
            {
                foreach (string vat in new[] { "0", "1", "3", "5", "6", "11", "13", "31", "33" }) Add("vatType", vat);
            }

            /// <summary>Adds a record (account, vatType, department, project, customer) by its number; returns its id.</summary>
            public long Add(string kind, string number)
            {
                Dictionary<string, long> list;
                if (!Lists.TryGetValue(kind, out list)) Lists[kind] = list = new Dictionary<string, long>();
                long id;
                if (!list.TryGetValue(number, out id)) list[number] = id = Interlocked();
                return id;
            }

            internal bool HasId(string kind, long id)
            {
                Dictionary<string, long> list;
                return Lists.TryGetValue(kind, out list) && list.ContainsValue(id);
            }

            internal IEnumerable<KeyValuePair<string, long>> All(string kind)
            {
                Dictionary<string, long> list;
                return Lists.TryGetValue(kind, out list) ? list : Enumerable.Empty<KeyValuePair<string, long>>();
            }
        }

        private static long nextId = 1000;
        private static long Interlocked() { return System.Threading.Interlocked.Increment(ref nextId); }

        private static readonly Dictionary<string, TripletexCompany> companies = new Dictionary<string, TripletexCompany>();
        private readonly Dictionary<string, string> sessions = new Dictionary<string, string>();
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The company of an employee token, made when first asked for.</summary>
        public static TripletexCompany Company(string employeeToken)
        {
            lock (companies)
            {
                TripletexCompany company;
                if (!companies.TryGetValue(employeeToken, out company)) companies[employeeToken] = company = new TripletexCompany();
                return company;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring("/tripletex/v2/".Length);
            if (path == "token/session/:create" && request.HttpMethod == "PUT")
            {
                string employeeToken = request.QueryString["employeeToken"];
                // Any non-empty consumer and employee token is accepted here, and an unknown
                // employee token gets a new empty company; the real Tripletex API only issues a
                // session for tokens it knows.
                if (string.IsNullOrEmpty(request.QueryString["consumerToken"]) || string.IsNullOrEmpty(employeeToken))
                {
                    Error(context, 403, "Invalid consumer or employee token");
                    return;
                }
                string token = Guid.NewGuid().ToString("N");
                // No expiration date is read and sessions here never end, whereas Tripletex
                // session tokens stop working at the expiration date given when they are created.
                lock (sessions) sessions[token] = employeeToken;
                Answer(context, 200, new { value = new { token } });
                return;
            }
            string employee = null;
            string auth = request.Headers["Authorization"];
            if (auth != null && auth.StartsWith("Basic "))
            {
                string[] pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(new[] { ':' }, 2);
                // The user-name half of the basic-auth pair is ignored, so a request always acts
                // for the token's own company; Tripletex reads it as the company to act for, with
                // 0 meaning the employee's own.
                lock (sessions) if (pair.Length == 2) sessions.TryGetValue(pair[1], out employee);
            }
            if (employee == null)
            {
                Error(context, 401, "Unauthorized");
                return;
            }
            TripletexCompany company = Company(employee);
            lock (company)
            {
                if (request.HttpMethod == "GET")
                {
                    string kind = path == "ledger/account" ? "account" : path == "ledger/vatType" ? "vatType" : path;
                    string number = request.QueryString["number"] ?? request.QueryString["departmentNumber"] ?? request.QueryString["customerAccountNumber"];
                    // Paging and field parameters such as from, count and fields are not read, so
                    // every matching record comes back in one answer, unlike the real API, which
                    // pages its results.
                    var values = company.All(kind).Where(r => number == null || r.Key == number)
                        .Select(r => new Dictionary<string, object> { { "id", r.Value }, { "number", Number(r.Key) } }).ToList();
                    Answer(context, 200, new { fullResultSize = values.Count, count = values.Count, values });
                }
                else if (path == "ledger/voucher" && request.HttpMethod == "POST")
                    PostVoucher(context, company);
                else
                    Error(context, 404, "Not served: " + request.HttpMethod + " " + path);
            }
        }

        /// <summary>Saves a voucher whose postings balance and name the company's accounts and VAT types.</summary>
        private static void PostVoucher(HttpListenerContext context, TripletexCompany company)
        {
            Dictionary<string, object> voucher;
            using (var reader = new StreamReader(context.Request.InputStream))
                voucher = (Dictionary<string, object>)Json.DeserializeObject(reader.ReadToEnd());
            var postings = ((voucher.ContainsKey("postings") ? voucher["postings"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
            if (postings.Count == 0)
            {
                Error(context, 422, "Validation failed", "postings", "A voucher needs postings");
                return;
            }
            decimal sum = 0;
            foreach (var posting in postings)
            {
                long accountId = Id(posting, "account");
                if (!company.HasId("account", accountId))
                {
                    Error(context, 422, "Validation failed", "postings.account", "Account " + accountId + " does not exist");
                    return;
                }
                long vatId = Id(posting, "vatType");
                if (vatId != 0 && !company.HasId("vatType", vatId))
                {
                    Error(context, 422, "Validation failed", "postings.vatType", "VAT type " + vatId + " does not exist");
                    return;
                }
                sum += Convert.ToDecimal(posting.ContainsKey("amountGross") ? posting["amountGross"] ?? 0m : 0m, CultureInfo.InvariantCulture);
            }
            if (sum != 0)
            {
                Error(context, 422, "Validation failed", "postings", "The postings do not balance: " + sum.ToString(CultureInfo.InvariantCulture));
                return;
            }
            company.Vouchers.Add(voucher);
            long id = Interlocked();
            Answer(context, 201, new { value = new { id, number = company.Vouchers.Count, description = voucher.ContainsKey("description") ? voucher["description"] : null } });
        }

        private static long Id(Dictionary<string, object> posting, string name)
        {
            var reference = posting.ContainsKey(name) ? posting[name] as Dictionary<string, object> : null;
            return reference != null && reference.ContainsKey("id") && reference["id"] != null ? Convert.ToInt64(reference["id"], CultureInfo.InvariantCulture) : 0;
        }

        private static object Number(string number)
        {
            long n;
            return long.TryParse(number, out n) ? (object)n : number;
        }

        private static void Error(HttpListenerContext context, int status, string message, string field = null, string fieldMessage = null)
        {
            Answer(context, status, new
            {
                status,
                message,
                validationMessages = field == null ? null : new[] { new { field, message = fieldMessage } },
                requestId = Guid.NewGuid().ToString()
            });
        }

        private static void Answer(HttpListenerContext context, int status, object body)
        {
            Program.Reply(context, status, "application/json; charset=utf-8", Json.Serialize(body));
        }
    }
}

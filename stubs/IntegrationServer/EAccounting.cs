// Visma eAccounting's API as the eAccounting integration calls it for a journal, under
// /eaccounting/: a bearer token for a refresh token (POST connect/token, which also hands out the
// next refresh token), then under v2/ the fiscal years, the accounts of a fiscal year, VAT codes,
// terms of payment, projects, cost centres and customers, and vouchers (POST vouchers), which must
// balance and name accounts of the company, and customer ledger items. A company (one per first
// refresh token) starts with the current calendar year as its fiscal year, standard VAT codes and
// no accounts; a test adds accounts through Company. Kept in memory per run.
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
    public class EAccounting
    {
        public class EAccountingCompany
        {
            public readonly Dictionary<int, string> Accounts = new Dictionary<int, string>();
            public readonly List<Dictionary<string, object>> Vouchers = new List<Dictionary<string, object>>();
            public readonly List<Dictionary<string, object>> Customers = new List<Dictionary<string, object>>();
            public readonly List<Dictionary<string, object>> LedgerItems = new List<Dictionary<string, object>>();
            public readonly string FiscalYearId = Guid.NewGuid().ToString();
        }

        private static readonly Dictionary<string, EAccountingCompany> companies = new Dictionary<string, EAccountingCompany>();
        private readonly Dictionary<string, EAccountingCompany> refreshTokens = new Dictionary<string, EAccountingCompany>();
        private readonly Dictionary<string, EAccountingCompany> accessTokens = new Dictionary<string, EAccountingCompany>();
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The company first reached with this refresh token, made when first asked for.</summary>
        public static EAccountingCompany Company(string refreshToken)
        {
            lock (companies)
            {
                EAccountingCompany company;
                if (!companies.TryGetValue(refreshToken, out company)) companies[refreshToken] = company = new EAccountingCompany();
                return company;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            var request = context.Request;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath).Substring("/eaccounting/".Length).ToLowerInvariant();
            string body;
            using (var reader = new StreamReader(request.InputStream)) body = reader.ReadToEnd();
            // Token exchange is served here on the same listener under /eaccounting/, whereas the
            // real service issues tokens from Visma's separate identity server rather than under
            // the API's address.
            if (path == "connect/token" && request.HttpMethod == "POST")
            {
                var form = HttpUtility.ParseQueryString(body);
                string refreshToken = form["refresh_token"];
                if (form["grant_type"] != "refresh_token" || string.IsNullOrEmpty(refreshToken))
                {
                    Program.Reply(context, 400, "application/json", Json.Serialize(new { error = "invalid_grant" }));
                    return;
                }
                EAccountingCompany company;
                lock (refreshTokens)
                {
                    if (!refreshTokens.TryGetValue(refreshToken, out company)) company = Company(refreshToken);
                    refreshTokens.Remove(refreshToken);
                    string next = Guid.NewGuid().ToString("N"), access = Guid.NewGuid().ToString("N");
                    refreshTokens[next] = company;
                    accessTokens[access] = company;
                    Program.Reply(context, 200, "application/json", Json.Serialize(new { access_token = access, refresh_token = next, token_type = "Bearer", expires_in = 3600 }));
                }
                return;
            }
            string auth = request.Headers["Authorization"] ?? string.Empty;
            EAccountingCompany c = null;
            if (auth.StartsWith("Bearer ")) lock (refreshTokens) accessTokens.TryGetValue(auth.Substring(7), out c);
            if (c == null || !path.StartsWith("v2/"))
            {
                Error(context, c == null ? 401 : 404, "Unauthorized or unknown path");
                return;
            }
            path = path.Substring(3);
            lock (c)
            {
                if (request.HttpMethod == "GET" && path == "fiscalyears")
                    Page(context, new[] { new { Id = c.FiscalYearId, StartDate = new DateTime(DateTime.Today.Year, 1, 1).ToString("yyyy-MM-dd"), EndDate = new DateTime(DateTime.Today.Year, 12, 31).ToString("yyyy-MM-dd") } });
                else if (request.HttpMethod == "GET" && path.StartsWith("accounts/"))
                    Page(context, c.Accounts.Select(a => new { Number = a.Key, Name = a.Value }).ToArray());
                else if (request.HttpMethod == "GET" && path == "vatcodes")
                    Page(context, new[] { new { Id = "vat-0", Code = "0", VatRate = 0m }, new { Id = "vat-3", Code = "3", VatRate = 0.25m },
                                          new { Id = "vat-31", Code = "31", VatRate = 0.15m }, new { Id = "vat-33", Code = "33", VatRate = 0.12m },
                                          new { Id = "vat-5", Code = "5", VatRate = 0m } });
                else if (request.HttpMethod == "GET" && path == "termsofpayments")
                    Page(context, new[] { new { Id = "top-14", Name = "14 dager", NumberOfDays = 14, AvailableForSales = true } });
                else if (request.HttpMethod == "GET" && (path == "projects" || path == "costcenters"))
                    Page(context, new object[0]);
                else if (request.HttpMethod == "GET" && path == "customers")
                    Page(context, c.Customers.ToArray());
                else if ((request.HttpMethod == "POST" && path == "customers") || (request.HttpMethod == "PATCH" && path.StartsWith("customers/")))
                {
                    var customer = (Dictionary<string, object>)Json.DeserializeObject(body);
                    string id = path.StartsWith("customers/") ? path.Substring("customers/".Length) : Guid.NewGuid().ToString();
                    c.Customers.RemoveAll(x => (string)x["Id"] == id);
                    customer["Id"] = id;
                    c.Customers.Add(customer);
                    Program.Reply(context, request.HttpMethod == "POST" ? 201 : 200, "application/json", Json.Serialize(customer));
                }
                else if (request.HttpMethod == "POST" && path == "vouchers")
                    PostVoucher(context, c, (Dictionary<string, object>)Json.DeserializeObject(body));
                else if (request.HttpMethod == "POST" && path == "customerledgeritems")
                {
                    var item = (Dictionary<string, object>)Json.DeserializeObject(body);
                    c.LedgerItems.Add(item);
                    Program.Reply(context, 201, "application/json", Json.Serialize(item));
                }
                else
                    Error(context, 404, "Not served: " + request.HttpMethod + " " + path);
            }
        }

        /// <summary>Saves a voucher whose rows balance (debit = credit) and name the company's accounts.</summary>
        private static void PostVoucher(HttpListenerContext context, EAccountingCompany company, Dictionary<string, object> voucher)
        {
            var rows = ((voucher.ContainsKey("Rows") ? voucher["Rows"] : null) as IEnumerable ?? new object[0]).Cast<Dictionary<string, object>>().ToList();
            if (rows.Count == 0)
            {
                Error(context, 400, "The voucher has no rows");
                return;
            }
            decimal balance = 0;
            foreach (var row in rows)
            {
                int account = Convert.ToInt32(row["AccountNumber"], CultureInfo.InvariantCulture);
                if (!company.Accounts.ContainsKey(account))
                {
                    Error(context, 400, "Account " + account + " does not exist");
                    return;
                }
                balance += Convert.ToDecimal(row.ContainsKey("DebitAmount") ? row["DebitAmount"] ?? 0m : 0m, CultureInfo.InvariantCulture)
                         - Convert.ToDecimal(row.ContainsKey("CreditAmount") ? row["CreditAmount"] ?? 0m : 0m, CultureInfo.InvariantCulture);
            }
            if (balance != 0)
            {
                Error(context, 400, "The voucher does not balance: " + balance.ToString(CultureInfo.InvariantCulture));
                return;
            }
            voucher["Id"] = Guid.NewGuid().ToString();
            company.Vouchers.Add(voucher);
            voucher["NumberAndNumberSeries"] = "A" + company.Vouchers.Count;
            Program.Reply(context, 201, "application/json; charset=utf-8", Json.Serialize(voucher));
        }

        /// <summary>
        /// Every list comes back whole as page 1 of 1, whatever paging the request asks for, unlike
        /// the real API, which splits large results into pages.
        /// </summary>
        private static void Page(HttpListenerContext context, IList data)
        {
            Program.Reply(context, 200, "application/json; charset=utf-8", Json.Serialize(new
            {
                Meta = new { CurrentPage = 1, PageSize = data.Count, TotalNumberOfPages = 1, TotalNumberOfResults = data.Count },
                Data = data
            }));
        }

        private static void Error(HttpListenerContext context, int status, string message)
        {
            Program.Reply(context, status, "application/json; charset=utf-8",
                Json.Serialize(new { ErrorCode = status, DeveloperErrorMessage = message, ErrorId = Guid.NewGuid().ToString() }));
        }
    }
}

// 24SevenOffice's SOAP services as the references call them (document/literal, namespace
// http://24sevenOffice.com/webservices): a login gives a session id that later calls send back as
// the ASP.NET_SessionId cookie; companies and saved bundles are kept in memory per run.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace IntegrationServer
{
    public class TwentyFourSevenOffice
    {
        private static readonly XNamespace Ws = "http://24sevenOffice.com/webservices";
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        private readonly object gate = new object();
        private readonly Dictionary<string, string> sessions = new Dictionary<string, string>();
        private readonly Dictionary<int, XElement> companies = new Dictionary<int, XElement>();
        private readonly HashSet<string> savedVouchers = new HashSet<string>();
        private int nextCompanyId = 10000;

        public void Handle(HttpListenerContext context)
        {
            XDocument request;
            using (var reader = new StreamReader(context.Request.InputStream))
                request = XDocument.Parse(reader.ReadToEnd());
            XElement call = request.Root.Element(Soap + "Body").Elements().First();
            string operation = call.Name.LocalName;
            Cookie cookie = context.Request.Cookies["ASP.NET_SessionId"];
            string user = null;
            lock (gate)
            {
                if (cookie != null) sessions.TryGetValue(cookie.Value, out user);
                XElement result;
                switch (operation)
                {
                    case "Login":
                        result = new XElement(Ws + "LoginResult", Login(call.Element(Ws + "credential")));
                        break;
                    case "GetIdentities":
                        if (user == null) { Fault(context, "Not authenticated"); return; }
                        result = new XElement(Ws + "GetIdentitiesResult", Identity(user));
                        break;
                    case "SetIdentity":
                        if (user == null) { Fault(context, "Not authenticated"); return; }
                        // The identity sent is not read and the answer is always true, while the
                        // real service switches the session to the identity it is given.
                        result = new XElement(Ws + "SetIdentityResult", "true");
                        break;
                    case "GetCompanies":
                        if (user == null) { Fault(context, "Not authenticated"); return; }
                        // Only the search parameters are read; the whole stored company comes
                        // back, whereas the real service fills in just the properties the request
                        // asks for.
                        result = new XElement(Ws + "GetCompaniesResult", GetCompanies(call.Element(Ws + "searchParams")));
                        break;
                    case "SaveCompanies":
                        if (user == null) { Fault(context, "Not authenticated"); return; }
                        result = new XElement(Ws + "SaveCompaniesResult",
                            (call.Element(Ws + "companies") ?? new XElement("none")).Elements(Ws + "Company").Select(SaveCompany).ToList());
                        break;
                    case "SaveBundleList":
                        result = new XElement(Ws + "SaveBundleListResult", SaveBundleList(user, call.Element(Ws + "bundlelist")));
                        break;
                    default:
                        Fault(context, "Unknown operation " + operation);
                        return;
                }
                var response = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap),
                    new XElement(Soap + "Body", new XElement(Ws + operation + "Response", result))));
                Program.Reply(context, 200, "text/xml; charset=utf-8", response.ToString(SaveOptions.DisableFormatting));
            }
        }

        /// <summary>A user name and a password give a new session id; a missing one gives an empty answer.</summary>
        private string Login(XElement credential)
        {
            string username = Text(credential, "Username");
            string password = Text(credential, "Password");
            // Any non-empty user name and password give a session here; the real service only logs
            // in with valid credentials.
            if (username.Length == 0 || password.Length == 0) return string.Empty;
            string session = Guid.NewGuid().ToString("N");
            sessions[session] = username;
            return session;
        }

        /// <summary>The one company identity of the logged-in user, named after the user.</summary>
        private static XElement Identity(string user)
        {
            // Both Ids are new GUIDs on every call, so an identity id from one answer won't match
            // the next, unlike the real service, where an identity keeps its id.
            return new XElement(Ws + "Identity",
                new XElement(Ws + "Id", Guid.NewGuid()),
                new XElement(Ws + "User", new XElement(Ws + "Id", Guid.NewGuid()), new XElement(Ws + "Name", user)),
                new XElement(Ws + "Client", new XElement(Ws + "Id", 1), new XElement(Ws + "Name", user)),
                new XElement(Ws + "IsCurrent", "true"),
                new XElement(Ws + "IsDefault", "true"));
        }

        private IEnumerable<XElement> GetCompanies(XElement search)
        {
            int id = Int(search, "CompanyId");
            string name = Text(search, "CompanyName");
            return companies.Where(c => (id == 0 || c.Key == id) && (name.Length == 0 || Text(c.Value, "Name") == name))
                            .Select(c => new XElement(c.Value)).ToList();
        }

        /// <summary>
        /// Stores a company: its own Id when it asks for it (ExplicitlySpecifyNewCompanyId), else the
        /// next free one; without a name it is refused with an APIException in the answer.
        /// </summary>
        private XElement SaveCompany(XElement company)
        {
            var saved = new XElement(company);
            if (Text(company, "Name").Length == 0)
            {
                saved.Add(new XElement(Ws + "APIException", new XElement(Ws + "Type", "ValidationException"),
                    new XElement(Ws + "Message", "Name is required")));
                return saved;
            }
            int id = Int(company, "Id");
            if (!(Text(company, "ExplicitlySpecifyNewCompanyId") == "true" && id > 0))
                id = id > 0 && companies.ContainsKey(id) ? id : nextCompanyId++;
            SetValue(saved, "Id", id.ToString(CultureInfo.InvariantCulture));
            if (Int(company, "LedgerCustomerAccount") == 0) SetValue(saved, "LedgerCustomerAccount", "1500");
            companies[id] = saved;
            return new XElement(saved);
        }

        /// <summary>
        /// Saves the bundles' vouchers. A voucher whose entries don't sum to zero is not saved unless
        /// the list allows differences; a voucher number already saved in that bundle is a duplicate.
        /// </summary>
        private IEnumerable<XElement> SaveBundleList(string user, XElement list)
        {
            if (user == null) return Response("NotAuthenticated", "No session");
            bool allowDifference = Text(list, "AllowDifference") == "true";
            var bundles = (list.Element(Ws + "Bundles") ?? new XElement("none")).Elements(Ws + "Bundle").ToList();
            if (bundles.Count == 0) return Response("NotSaved", "No bundles");
            var keys = new List<string>();
            int vouchers = 0;
            decimal total = 0;
            foreach (XElement bundle in bundles)
            {
                string bundleName = Text(bundle, "Name");
                foreach (XElement voucher in (bundle.Element(Ws + "Vouchers") ?? new XElement("none")).Elements(Ws + "Voucher"))
                {
                    var entries = (voucher.Element(Ws + "Entries") ?? new XElement("none")).Elements(Ws + "Entry").ToList();
                    if (entries.Count == 0) return Response("NotSaved", "Voucher " + Text(voucher, "TransactionNo") + " has no entries");
                    decimal sum = entries.Sum(e => Dec(e, "Amount"));
                    if (sum != 0 && !allowDifference)
                        return Response("NotSaved", "Voucher " + Text(voucher, "TransactionNo") + " does not balance: " + sum.ToString(CultureInfo.InvariantCulture));
                    string key = user + "\t" + bundleName + "\t" + Text(voucher, "TransactionNo");
                    if (savedVouchers.Contains(key) || keys.Contains(key))
                        return Response("DublicateData", "Voucher " + Text(voucher, "TransactionNo") + " is already saved in " + bundleName);
                    keys.Add(key);
                    vouchers++;
                    total += entries.Where(e => Dec(e, "Amount") > 0).Sum(e => Dec(e, "Amount"));
                }
            }
            foreach (string key in keys) savedVouchers.Add(key);
            return Response("Ok", string.Format(CultureInfo.InvariantCulture, "{0} vouchers saved, debit {1:0.00}", vouchers, total));
        }

        private static IEnumerable<XElement> Response(string type, string description)
        {
            return new[] { new XElement(Ws + "Type", type), new XElement(Ws + "Description", description) };
        }

        private static void Fault(HttpListenerContext context, string message)
        {
            var fault = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap),
                new XElement(Soap + "Body", new XElement(Soap + "Fault",
                    new XElement("faultcode", "soap:Client"), new XElement("faultstring", message)))));
            Program.Reply(context, 500, "text/xml; charset=utf-8", fault.ToString(SaveOptions.DisableFormatting));
        }

        private static string Text(XElement parent, string name)
        {
            XElement e = parent == null ? null : parent.Element(Ws + name);
            return e == null ? string.Empty : e.Value.Trim();
        }

        private static int Int(XElement parent, string name)
        {
            int value;
            return int.TryParse(Text(parent, name), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0;
        }

        private static decimal Dec(XElement parent, string name)
        {
            decimal value;
            return decimal.TryParse(Text(parent, name), NumberStyles.Number, CultureInfo.InvariantCulture, out value) ? value : 0m;
        }

        private static void SetValue(XElement parent, string name, string value)
        {
            XElement e = parent.Element(Ws + name);
            if (e == null) parent.AddFirst(new XElement(Ws + name, value)); else e.Value = value;
        }
    }
}

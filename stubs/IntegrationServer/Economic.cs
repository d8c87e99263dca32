// e-conomic's books as the e-conomic SDK stand-in (stubs/Economic) calls them under /economic/:
// a POST per call, the arguments as attributes of an <args> element, the answer an element or
// <none/>. An agreement's books (company currency, debtor groups, terms of payment, layouts,
// accounts, VAT accounts, cash books, currencies, departments, projects, debtors and the posted
// cash book entries) are kept in memory per run; a new agreement starts as e-conomic's does, with
// one debtor group, one term of payment and one layout, and no cash book, which the user must
// create (a test does that through Books).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace IntegrationServer
{
    public class Economic
    {
        /// <summary>The books of one agreement (by its number, or "token:" and the grant token).</summary>
        public class AgreementBooks
        {
            public string BaseCurrency = "NOK";
            public readonly Dictionary<string, List<XElement>> Lists = new Dictionary<string, List<XElement>>();
            public readonly List<XElement> Entries = new List<XElement>();

            public AgreementBooks()
            {
                Add("debtorgroup", "1", "Innenlandske kunder");
                Add("termofpayment", "1", "Netto 14 dager");
                Add("templatecollection", "1", "Standard");
                Add("currency", BaseCurrency, BaseCurrency);
            }

            /// <summary>Adds a record (account, vataccount, cashbook, currency, department, project, ...).</summary>
            public XElement Add(string kind, string number, string name)
            {
                List<XElement> list;
                if (!Lists.TryGetValue(kind, out list)) Lists[kind] = list = new List<XElement>();
                var record = new XElement(kind, new XAttribute("number", number), new XAttribute("name", name ?? string.Empty));
                list.Add(record);
                return record;
            }

            public XElement Find(string kind, string number)
            {
                List<XElement> list;
                if (!Lists.TryGetValue(kind, out list)) return null;
                return list.FirstOrDefault(r => string.Equals((string)r.Attribute("number"), number, StringComparison.OrdinalIgnoreCase)
                                             || (kind == "cashbook" && (string)r.Attribute("name") == number));
            }

            public List<XElement> All(string kind)
            {
                List<XElement> list;
                return Lists.TryGetValue(kind, out list) ? list : new List<XElement>();
            }
        }

        private static readonly Dictionary<string, AgreementBooks> agreements = new Dictionary<string, AgreementBooks>();
        private readonly Dictionary<string, string> sessions = new Dictionary<string, string>();

        /// <summary>The books of an agreement, made when first asked for.</summary>
        public static AgreementBooks Books(string agreement)
        {
            lock (agreements)
            {
                AgreementBooks books;
                if (!agreements.TryGetValue(agreement, out books)) agreements[agreement] = books = new AgreementBooks();
                return books;
            }
        }

        public void Handle(HttpListenerContext context)
        {
            string op = context.Request.Url.AbsolutePath.Substring("/economic/".Length).ToLowerInvariant();
            XElement args;
            using (var reader = new StreamReader(context.Request.InputStream))
                args = XElement.Parse(reader.ReadToEnd());
            if (op == "connect")
            {
                string agreement;
                if (!string.IsNullOrEmpty((string)args.Attribute("token")))
                    agreement = "token:" + (string)args.Attribute("token");
                else if ((int?)args.Attribute("agreement") > 0 && !string.IsNullOrEmpty((string)args.Attribute("user"))
                         && !string.IsNullOrEmpty((string)args.Attribute("password")))
                    agreement = ((int)args.Attribute("agreement")).ToString(CultureInfo.InvariantCulture);
                else
                {
                    Program.Reply(context, 401, "text/plain", "Agreement number, user and password, or a token, are required");
                    return;
                }
                string session = Guid.NewGuid().ToString("N");
                lock (sessions) sessions[session] = agreement;
                Answer(context, new XElement("session", session));
                return;
            }
            string key;
            lock (sessions)
                if (!sessions.TryGetValue(context.Request.Headers["X-Session"] ?? string.Empty, out key))
                {
                    Program.Reply(context, 401, "text/plain", "Not connected");
                    return;
                }
            AgreementBooks books = Books(key);
            lock (books)
            {
                switch (op)
                {
                    case "disconnect":
                        lock (sessions) sessions.Remove(context.Request.Headers["X-Session"]);
                        Answer(context, new XElement("none"));
                        break;
                    case "company":
                        Answer(context, new XElement("company", new XAttribute("basecurrency", books.BaseCurrency)));
                        break;
                    case "find":
                        Answer(context, books.Find((string)args.Attribute("kind"), (string)args.Attribute("number")) ?? new XElement("none"));
                        break;
                    case "all":
                        Answer(context, new XElement("list", books.All((string)args.Attribute("kind"))));
                        break;
                    case "savedebtor":
                        Answer(context, SaveDebtor(books, args));
                        break;
                    case "postentries":
                        string error = PostEntries(books, args);
                        if (error == null) Answer(context, new XElement("posted", args.Elements().Count()));
                        else Program.Reply(context, 400, "text/plain", error);
                        break;
                    default:
                        Program.Reply(context, 404, "text/plain", "Unknown call " + op);
                        break;
                }
            }
        }

        /// <summary>Creates the debtor (a name is required) or updates the one with that number.</summary>
        private static XElement SaveDebtor(AgreementBooks books, XElement args)
        {
            string number = (string)args.Attribute("number");
            if (string.IsNullOrEmpty(number) || string.IsNullOrEmpty((string)args.Attribute("name")))
                return new XElement("error", "A debtor needs a number and a name");
            XElement debtor = books.Find("debtor", number) ?? books.Add("debtor", number, (string)args.Attribute("name"));
            foreach (XAttribute a in args.Attributes()) debtor.SetAttributeValue(a.Name, a.Value);
            return debtor;
        }

        /// <summary>
        /// Posts the entries to their cash book, all or none: the cash book, the debtor of a customer
        /// entry, the account of a cash entry, and the VAT account, currency, department and project
        /// named must exist.
        /// </summary>
        private static string PostEntries(AgreementBooks books, XElement args)
        {
            foreach (XElement entry in args.Elements("entry"))
            {
                string voucher = (string)entry.Attribute("voucher");
                if (books.Find("cashbook", (string)entry.Attribute("cashbook")) == null) return "Voucher " + voucher + ": unknown cash book";
                string type = (string)entry.Attribute("type");
                if (type == "Customer" && books.Find("debtor", (string)entry.Attribute("debtor")) == null)
                    return "Voucher " + voucher + ": unknown debtor " + (string)entry.Attribute("debtor");
                if (type == "Cash" && books.Find("account", (string)entry.Attribute("account")) == null)
                    return "Voucher " + voucher + ": unknown account " + (string)entry.Attribute("account");
                foreach (string kind in new[] { "vataccount", "currency", "department", "project" })
                {
                    string number = (string)entry.Attribute(kind);
                    if (!string.IsNullOrEmpty(number) && books.Find(kind, number) == null)
                        return "Voucher " + voucher + ": unknown " + kind + " " + number;
                }
            }
            books.Entries.AddRange(args.Elements("entry").Select(e => new XElement(e)));
            return null;
        }

        private static void Answer(HttpListenerContext context, XElement answer)
        {
            Program.Reply(context, 200, "text/xml; charset=utf-8", answer.ToString(SaveOptions.DisableFormatting));
        }
    }
}

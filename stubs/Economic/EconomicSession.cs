// Stand-in for the e-conomic SDK (Economic.Api), with only the members the journal export calls
// (ElectronicVouchers.SendToeconomic): a session connected to an agreement, finding the cash book,
// accounts, VAT accounts, currencies, departments and projects, reading and saving debtors, and
// posting cash book entries. Each call goes to e-conomic's books in the accounting services
// stand-in (stubs/IntegrationServer) at the address of the setting EconomicApiUrl (app.config) or
// the environment variable ECONOMIC_API_URL, else http://127.0.0.1:8731/economic/.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using Economic.Api.Data;

namespace Economic.Api.Exceptions
{
    public class AuthenticationException : Exception
    {
        public AuthenticationException(string message) : base(message) { }
    }
}

namespace Economic.Api
{
    public enum VatZone { Domestic, EU, Abroad }
    public enum CashBookEntryType { FinanceVoucher, DebtorPayment, CreditorInvoice, CreditorPayment, Customer, Cash, Supplier }

    public interface IEntity { string Number { get; } string Name { get; } }
    public interface ICashBook : IEntity { }
    public interface IAccount : IEntity { }
    public interface IVatAccount : IEntity { }
    public interface ICurrency : IEntity { string Code { get; } }
    public interface IDepartment : IEntity { }
    public interface IProject : IEntity { }
    public interface IDebtorGroup : IEntity { }
    public interface ITermOfPayment : IEntity { }
    public interface ITemplateCollection : IEntity { }
    public interface ICreditor : IEntity { }
    public interface IDebtor : IEntity { }
    public interface ICompany { ICurrency BaseCurrency { get; } }

    /// <summary>
    /// One class stands for every entity kind, so FindUtil's cast to T always succeeds, and Code
    /// simply returns Number. Unlike the SDK's separate entity types, any record found here can be
    /// used as an account, a debtor or a currency alike.
    /// </summary>
    internal class Entity : ICashBook, IAccount, IVatAccount, ICurrency, IDepartment, IProject, IDebtorGroup, ITermOfPayment, ITemplateCollection, ICreditor, IDebtor
    {
        public Entity(XElement e) { Number = (string)e.Attribute("number"); Name = (string)e.Attribute("name"); }
        public string Number { get; private set; }
        public string Name { get; private set; }
        public string Code { get { return Number; } }
    }

    internal class Company : ICompany { public ICurrency BaseCurrency { get; set; } }

    public class EconomicSession
    {
        private readonly string appIdentifier;
        private string session;

        public EconomicSession(string appIdentifier) { this.appIdentifier = appIdentifier; }

        /// <summary>
        /// The real SDK talks to e-conomic's own web service, but in this stub every call is a
        /// plain XML POST to this address. The address always ends in a slash, so Call can simply
        /// append the operation name.
        /// </summary>
        internal static string BaseUrl
        {
            get
            {
                string url = Environment.GetEnvironmentVariable("ECONOMIC_API_URL");
                if (string.IsNullOrEmpty(url)) url = ConfigurationManager.AppSettings["EconomicApiUrl"];
                if (string.IsNullOrEmpty(url)) url = "http://127.0.0.1:8731/economic/";
                return url.EndsWith("/") ? url : url + "/";
            }
        }

        public void Connect(int agreementNumber, string userName, string password)
        {
            Login(new XElement("args", new XAttribute("agreement", agreementNumber), new XAttribute("user", userName ?? ""), new XAttribute("password", password ?? "")));
        }

        public void ConnectWithToken(string token, string appToken)
        {
            Login(new XElement("args", new XAttribute("token", token ?? ""), new XAttribute("apptoken", appToken ?? "")));
        }

        private void Login(XElement args)
        {
            try { session = Call("connect", args).Value; }
            catch (WebException ex) when (ex.Response is HttpWebResponse && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Unauthorized)
            {
                throw new Exceptions.AuthenticationException(ReadError(ex));
            }
        }

        public void Disconnect()
        {
            if (session != null) Call("disconnect", new XElement("args"));
            session = null;
        }

        internal XElement Call(string op, XElement args)
        {
            var request = (HttpWebRequest)WebRequest.Create(BaseUrl + op);
            request.Method = "POST";
            request.ContentType = "text/xml; charset=utf-8";
            request.UserAgent = appIdentifier;
            if (session != null) request.Headers["X-Session"] = session;
            byte[] body = System.Text.Encoding.UTF8.GetBytes(args.ToString(SaveOptions.DisableFormatting));
            using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                    return XElement.Parse(reader.ReadToEnd());
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.BadRequest)
            {
                throw new InvalidOperationException(ReadError(ex));
            }
        }

        private static string ReadError(WebException ex)
        {
            using (var reader = new StreamReader(ex.Response.GetResponseStream())) return reader.ReadToEnd();
        }

        internal Entity Find(string kind, object number)
        {
            XElement e = Call("find", new XElement("args", new XAttribute("kind", kind), new XAttribute("number", Convert.ToString(number, CultureInfo.InvariantCulture))));
            return e.Name == "none" ? null : new Entity(e);
        }

        internal Entity[] All(string kind)
        {
            return Call("all", new XElement("args", new XAttribute("kind", kind))).Elements().Select(e => new Entity(e)).ToArray();
        }

        public CashBookUtil CashBook { get { return new CashBookUtil(this); } }
        public CompanyUtil Company { get { return new CompanyUtil(this); } }
        public AllUtil<IDebtorGroup> DebtorGroup { get { return new AllUtil<IDebtorGroup>(this, "debtorgroup"); } }
        public AllUtil<ITermOfPayment> TermOfPayment { get { return new AllUtil<ITermOfPayment>(this, "termofpayment"); } }
        public AllUtil<ITemplateCollection> TemplateCollection { get { return new AllUtil<ITemplateCollection>(this, "templatecollection"); } }
        public FindUtil<IAccount> Account { get { return new FindUtil<IAccount>(this, "account"); } }
        public FindUtil<IDepartment> Department { get { return new FindUtil<IDepartment>(this, "department"); } }
        public FindUtil<IProject> Project { get { return new FindUtil<IProject>(this, "project"); } }
        public VatAccountUtil VatAccount { get { return new VatAccountUtil(this); } }
        public CurrencyUtil Currency { get { return new CurrencyUtil(this); } }
        public DebtorUtil Debtor { get { return new DebtorUtil(this); } }
        public DebtorDataUtil DebtorData { get { return new DebtorDataUtil(this); } }
        public CashBookEntryDataUtil CashBookEntryData { get { return new CashBookEntryDataUtil(); } }
        public CashBookEntryUtil CashBookEntry { get { return new CashBookEntryUtil(this); } }
    }

    public class CashBookUtil
    {
        private readonly EconomicSession s;
        internal CashBookUtil(EconomicSession s) { this.s = s; }
        public ICashBook FindByName(string name) { return s.Find("cashbook", name); }
    }

    public class CompanyUtil
    {
        private readonly EconomicSession s;
        internal CompanyUtil(EconomicSession s) { this.s = s; }
        public ICompany Get()
        {
            string code = (string)s.Call("company", new XElement("args")).Attribute("basecurrency");
            return new Company { BaseCurrency = s.Find("currency", code) };
        }
    }

    public class AllUtil<T> where T : class
    {
        private readonly EconomicSession s; private readonly string kind;
        internal AllUtil(EconomicSession s, string kind) { this.s = s; this.kind = kind; }
        public T[] GetAll() { return s.All(kind).Cast<T>().ToArray(); }
    }

    public class FindUtil<T> where T : class
    {
        private readonly EconomicSession s; private readonly string kind;
        internal FindUtil(EconomicSession s, string kind) { this.s = s; this.kind = kind; }
        public T FindByNumber(int number) { return s.Find(kind, number) as T; }
    }

    public class VatAccountUtil
    {
        private readonly EconomicSession s;
        internal VatAccountUtil(EconomicSession s) { this.s = s; }
        public IVatAccount FindByVatCode(string vatCode) { return s.Find("vataccount", vatCode); }
    }

    public class CurrencyUtil
    {
        private readonly EconomicSession s;
        internal CurrencyUtil(EconomicSession s) { this.s = s; }
        public ICurrency FindByCode(string code) { return s.Find("currency", code); }
    }

    public class DebtorUtil
    {
        private readonly EconomicSession s;
        internal DebtorUtil(EconomicSession s) { this.s = s; }
        public IDebtor FindByNumber(string number) { return s.Find("debtor", number); }

        public IDebtor Create(string number, IDebtorGroup group, string name, VatZone vatZone)
        {
            return CreateFromData(new DebtorData { Number = number, DebtorGroup = group, Name = name, VatZone = vatZone });
        }

        public IDebtor CreateFromData(IDebtorData data) { return Save(data); }
        public void UpdateFromData(IDebtorData data) { Save(data); }

        private IDebtor Save(IDebtorData d)
        {
            XElement e = s.Call("savedebtor", new XElement("args",
                new XAttribute("number", d.Number ?? ""), new XAttribute("name", d.Name ?? ""),
                new XAttribute("group", d.DebtorGroup == null ? "" : d.DebtorGroup.Number), new XAttribute("vatzone", d.VatZone),
                new XAttribute("address", d.Address ?? ""), new XAttribute("postalcode", d.PostalCode ?? ""),
                new XAttribute("city", d.City ?? ""), new XAttribute("country", d.Country ?? ""), new XAttribute("email", d.Email ?? ""),
                new XAttribute("vatnumber", d.VatNumber ?? ""), new XAttribute("currency", d.Currency == null ? "" : d.Currency.Code),
                new XAttribute("termofpayment", d.TermOfPayment == null ? "" : d.TermOfPayment.Number),
                new XAttribute("layout", d.Layout == null ? "" : d.Layout.Number), new XAttribute("accessible", d.IsAccessible)));
            if (e.Name == "error") throw new InvalidOperationException(e.Value);
            return new Entity(e);
        }
    }

    public class DebtorDataUtil
    {
        private readonly EconomicSession s;
        internal DebtorDataUtil(EconomicSession s) { this.s = s; }

        public IDebtorData Create(string number, IDebtorGroup group, string name, VatZone vatZone)
        {
            return new DebtorData { Number = number, DebtorGroup = group, Name = name, VatZone = vatZone };
        }

        /// <summary>The debtor's saved data, to be changed and sent back with UpdateFromData.</summary>
        public IDebtorData GetData(IDebtor debtor)
        {
            XElement e = s.Call("find", new XElement("args", new XAttribute("kind", "debtor"), new XAttribute("number", debtor.Number)));
            return new DebtorData
            {
                Number = debtor.Number, Name = (string)e.Attribute("name"),
                DebtorGroup = s.All("debtorgroup").FirstOrDefault(g => g.Number == (string)e.Attribute("group")),
                Address = (string)e.Attribute("address"), PostalCode = (string)e.Attribute("postalcode"),
                City = (string)e.Attribute("city"), Country = (string)e.Attribute("country"), Email = (string)e.Attribute("email"),
                VatNumber = (string)e.Attribute("vatnumber"), IsAccessible = (bool?)e.Attribute("accessible") ?? true,
                Currency = string.IsNullOrEmpty((string)e.Attribute("currency")) ? null : s.Find("currency", (string)e.Attribute("currency")),
                TermOfPayment = s.All("termofpayment").FirstOrDefault(t => t.Number == (string)e.Attribute("termofpayment")),
                Layout = s.All("templatecollection").FirstOrDefault(t => t.Number == (string)e.Attribute("layout")),
            };
        }
    }

    public class CashBookEntryDataUtil
    {
        public ICashBookEntryData Create(CashBookEntryType type, ICashBook cashBook, IDebtor debtor, ICreditor creditor, IAccount account, IAccount contraAccount)
        {
            return new CashBookEntryData { Type = type, CashBook = cashBook, Debtor = debtor, Creditor = creditor, Account = account, ContraAccount = contraAccount };
        }
    }

    public class CashBookEntryUtil
    {
        private readonly EconomicSession s;
        internal CashBookEntryUtil(EconomicSession s) { this.s = s; }

        /// <summary>Posts all the entries to their cash books, or none when the books refuse one.</summary>
        public void CreateFromDataArray(ICashBookEntryData[] entries)
        {
            var args = new XElement("args");
            foreach (ICashBookEntryData e in entries)
            {
                // Each entry's Creditor is left out of the posted XML, so a creditor entry reaches
                // the books without its creditor, unlike the SDK, which sends the creditor with
                // the entry.
                var entry = new XElement("entry",
                    new XAttribute("type", e.Type), new XAttribute("cashbook", e.CashBook == null ? "" : e.CashBook.Name),
                    new XAttribute("voucher", e.VoucherNumber), new XAttribute("date", e.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
                    new XAttribute("amount", e.Amount.ToString(CultureInfo.InvariantCulture)),
                    new XAttribute("amountdefaultcurrency", e.AmountDefaultCurrency.ToString(CultureInfo.InvariantCulture)),
                    new XAttribute("text", e.Text ?? ""));
                if (e.Debtor != null) entry.SetAttributeValue("debtor", e.Debtor.Number);
                if (e.Account != null) entry.SetAttributeValue("account", e.Account.Number);
                if (e.ContraAccount != null) entry.SetAttributeValue("contraaccount", e.ContraAccount.Number);
                if (e.VatAccount != null) entry.SetAttributeValue("vataccount", e.VatAccount.Number);
                if (e.Currency != null) entry.SetAttributeValue("currency", e.Currency.Code);
                if (e.Department != null) entry.SetAttributeValue("department", e.Department.Number);
                if (e.Project != null) entry.SetAttributeValue("project", e.Project.Number);
                if (e.DebtorInvoiceNumber.HasValue) entry.SetAttributeValue("debtorinvoice", e.DebtorInvoiceNumber.Value);
                if (e.DueDate.HasValue) entry.SetAttributeValue("duedate", e.DueDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture));
                args.Add(entry);
            }
            s.Call("postentries", args);
        }
    }
}

namespace Economic.Api.Data
{
    public interface IDebtorData
    {
        string Number { get; set; }
        string Name { get; set; }
        IDebtorGroup DebtorGroup { get; set; }
        VatZone VatZone { get; set; }
        string Address { get; set; }
        string City { get; set; }
        string PostalCode { get; set; }
        string Country { get; set; }
        string Email { get; set; }
        string VatNumber { get; set; }
        ICurrency Currency { get; set; }
        ITermOfPayment TermOfPayment { get; set; }
        ITemplateCollection Layout { get; set; }
        bool IsAccessible { get; set; }
    }

    public interface ICashBookEntryData
    {
        CashBookEntryType Type { get; set; }
        ICashBook CashBook { get; set; }
        IDebtor Debtor { get; set; }
        ICreditor Creditor { get; set; }
        IAccount Account { get; set; }
        IAccount ContraAccount { get; set; }
        IVatAccount VatAccount { get; set; }
        ICurrency Currency { get; set; }
        IDepartment Department { get; set; }
        IProject Project { get; set; }
        int VoucherNumber { get; set; }
        int? DebtorInvoiceNumber { get; set; }
        DateTime Date { get; set; }
        DateTime? DueDate { get; set; }
        decimal Amount { get; set; }
        decimal AmountDefaultCurrency { get; set; }
        string Text { get; set; }
    }

    internal class DebtorData : IDebtorData
    {
        public string Number { get; set; }
        public string Name { get; set; }
        public IDebtorGroup DebtorGroup { get; set; }
        public VatZone VatZone { get; set; }
        public string Address { get; set; }
        public string City { get; set; }
        public string PostalCode { get; set; }
        public string Country { get; set; }
        public string Email { get; set; }
        public string VatNumber { get; set; }
        public ICurrency Currency { get; set; }
        public ITermOfPayment TermOfPayment { get; set; }
        public ITemplateCollection Layout { get; set; }
        public bool IsAccessible { get; set; }
    }

    internal class CashBookEntryData : ICashBookEntryData
    {
        public CashBookEntryType Type { get; set; }
        public ICashBook CashBook { get; set; }
        public IDebtor Debtor { get; set; }
        public ICreditor Creditor { get; set; }
        public IAccount Account { get; set; }
        public IAccount ContraAccount { get; set; }
        public IVatAccount VatAccount { get; set; }
        public ICurrency Currency { get; set; }
        public IDepartment Department { get; set; }
        public IProject Project { get; set; }
        public int VoucherNumber { get; set; }
        public int? DebtorInvoiceNumber { get; set; }
        public DateTime Date { get; set; }
        public DateTime? DueDate { get; set; }
        public decimal Amount { get; set; }
        public decimal AmountDefaultCurrency { get; set; }
        public string Text { get; set; }
    }
}

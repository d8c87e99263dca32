// Stand-in for the outside accounting services the integrations call, on one HTTP listener on
// 127.0.0.1 (port 8731, or the first argument). It answers 24SevenOffice's SOAP services under
// /24so/ as the web service references call them: Authenticate (Login, GetIdentities,
// SetIdentity), CompanyService (GetCompanies, SaveCompanies) and AccountService (SaveBundleList),
// e-conomic's books under /economic/ as the e-conomic SDK stand-in (stubs/Economic) calls them, and
// Tripletex's REST API under /tripletex/v2/ (session, accounts, VAT types, vouchers) and PowerOffice
// Go's under /poweroffice/ (client-credentials token, ledger accounts, cash journal vouchers) and
// Visma eAccounting's under /eaccounting/ (refresh-token login, fiscal years, accounts, vouchers)
// Fiken's under /fiken/ (refresh-token login, companies, general journal entries) and Uni
// Economy's under /uni/ (refresh-token login, companies, accounts, VAT types, journal entries).
// Everything is kept in memory and answered from what was sent; any other path (the licence
// service among them) gets 404, so a licence check is always refused.
using System;
using System.Net;
using System.Threading;

namespace IntegrationServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8731;
            HttpListener listener = Start(port);
            Console.WriteLine("IntegrationServer listening on http://127.0.0.1:" + port + "/");
            while (listener.IsListening) Thread.Sleep(1000);
            return 0;
        }

        /// <summary>Starts answering on 127.0.0.1:port on a background thread; Stop() on the listener ends it.</summary>
        public static HttpListener Start(int port)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            var office = new TwentyFourSevenOffice();
            var economic = new Economic();
            var tripletex = new Tripletex();
            var powerOffice = new PowerOffice();
            var eAccounting = new EAccounting();
            var fiken = new Fiken();
            var uni = new UniMicro();
            var loop = new Thread(() =>
            {
                try
                {
                    while (listener.IsListening)
                    {
                        HttpListenerContext context = listener.GetContext();
                        ThreadPool.QueueUserWorkItem(_ => Serve(office, economic, tripletex, powerOffice, eAccounting, fiken, uni, context));
                    }
                }
                catch (HttpListenerException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true };
            loop.Start();
            return listener;
        }

        private static void Serve(TwentyFourSevenOffice office, Economic economic, Tripletex tripletex, PowerOffice powerOffice, EAccounting eAccounting, Fiken fiken, UniMicro uni, HttpListenerContext context)
        {
            try
            {
                string path = context.Request.Url.AbsolutePath.ToLowerInvariant();
                if (path.StartsWith("/24so/") && context.Request.HttpMethod == "POST")
                    office.Handle(context);
                else if (path.StartsWith("/economic/") && context.Request.HttpMethod == "POST")
                    economic.Handle(context);
                else if (path.StartsWith("/tripletex/v2/"))
                    tripletex.Handle(context);
                else if (path.StartsWith("/poweroffice/"))
                    powerOffice.Handle(context);
                else if (path.StartsWith("/eaccounting/"))
                    eAccounting.Handle(context);
                else if (path.StartsWith("/fiken/"))
                    fiken.Handle(context);
                else if (path.StartsWith("/uni/"))
                    uni.Handle(context);
                else
                    Reply(context, 404, "text/plain", "not served here");
            }
            catch (Exception ex)
            {
                try { Reply(context, 500, "text/plain", ex.Message); } catch { }
            }
        }

        internal static void Reply(HttpListenerContext context, int status, string contentType, string body)
        {
            byte[] bytes = System.Text.Encoding.UTF8.GetBytes(body);
            context.Response.StatusCode = status;
            context.Response.ContentType = contentType;
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }
    }
}

/*
 * Integration tests write a BaxiAgent.ini, build the agent, and drive its non-public OnStart and
 * OnStop through reflection, acting as tills and terminals over loopback TCP. Till messages are
 * framed as a four-byte big-endian length followed by UTF-8 XML, and replies are read until one
 * with the expected root element arrives. Every test leaves the agent running so that Dispose can
 * stop it. DISPLAY is cleared around OnStart and then restored, except in the tray test, which
 * keeps it set and runs OnStart on its own thread.
 */
using MessageToolkit.Log;
using System;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Xunit;
using Agent = BaxiAgentService.BaxiAgentService;

namespace BaxiAgent.Tests
{
    /// <summary>
    /// Each test starts the agent as its service start does (OnStart) on loopback ports from
    /// BaxiAgent.ini, talks to it as a till or a terminal would, and stops it (OnStop).
    /// </summary>
    public class AgentTests : IDisposable
    {
        /// <summary>
        /// The constructor writes these ports into the ini file, so the agent listens here and the
        /// tests connect here.
        /// </summary>
        const int TillPort = 16002, TerminalPort = 16004;
        static readonly string LogDir = Path.Combine(Path.GetTempPath(), "baxiagent-tests");
        readonly Agent agent;
        /// <summary>
        /// Captured once per test instance so Start and Dispose can put back whatever value the run
        /// was launched with.
        /// </summary>
        readonly string display = Environment.GetEnvironmentVariable("DISPLAY");

        public AgentTests()
        {
            // Newline-separated key=value lines, rewritten for each test instance before the agent
            // is constructed.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BaxiAgent.ini"),
                "AgentServerPort=" + TillPort + "\nBaxiCorePort=" + TerminalPort + "\nLogPath=" + LogDir + "\n");
            agent = new Agent(new string[0]);
        }

        void Start()
        {
            Environment.SetEnvironmentVariable("DISPLAY", null); // the service path: OnStart returns
            Invoke(agent, "OnStart", new object[] { new string[0] });
            Environment.SetEnvironmentVariable("DISPLAY", display);
            // Connect retries until the till listener accepts, so Start returns only once the
            // agent is reachable.
            Connect(TillPort).Close();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DISPLAY", display);
            Invoke(agent, "OnStop");
        }

        static object Invoke(object target, string method, params object[] args)
        {
            // A Type target means a static member invoked with no instance, as used for Program's
            // handler; any other object supplies its runtime type and itself as the instance.
            Type type = target as Type ?? target.GetType();
            return type.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static)
                .Invoke(target is Type ? null : target, args);
        }

        static TcpClient Connect(int port)
        {
            // The filter swallows the first 50 failures with 100 ms pauses, about five seconds in
            // all; on attempt 51 it is false and the SocketException reaches the test.
            for (int i = 0; ; i++)
            {
                try { return new TcpClient("127.0.0.1", port); }
                catch (SocketException) when (i < 50) { Thread.Sleep(100); }
            }
        }

        static void Send(NetworkStream s, string xml)
        {
            byte[] b = Encoding.UTF8.GetBytes(xml);
            // Only the low 16 bits of the length are sent, big-endian after two zero bytes; a
            // 300-byte body gets the header 0, 0, 1, 44.
            s.Write(new byte[] { 0, 0, (byte)(b.Length >> 8), (byte)b.Length }, 0, 4);
            s.Write(b, 0, b.Length);
        }

        static XmlElement Receive(NetworkStream s, string name)
        {
            // Each read waits at most five seconds, so a reply that never comes fails the test
            // instead of hanging it.
            s.ReadTimeout = 5000;
            while (true)
            {
                byte[] prefix = Read(s, 4);
                XmlDocument doc = new XmlDocument();
                // The prefix is decoded as a full 32-bit big-endian length, and exactly that many
                // bytes are read before parsing.
                doc.LoadXml(Encoding.UTF8.GetString(Read(s, (prefix[0] << 24) | (prefix[1] << 16) | (prefix[2] << 8) | prefix[3])));
                // Frames with any other root element are discarded and the next frame is read.
                if (doc.DocumentElement.Name == name) return doc.DocumentElement;
            }
        }

        static byte[] Read(NetworkStream s, int n)
        {
            byte[] b = new byte[n];
            // NetworkStream.Read may return fewer bytes than asked, so reads repeat until n bytes
            // are in.
            for (int read = 0; read < n;) read += s.Read(b, read, n - read);
            return b;
        }

        [Fact]
        public void ListensForTillsAndTerminalsAndStopsCleanly()
        {
            Start();
            Connect(TerminalPort).Close();
            Invoke(agent, "OnStop");
            // After OnStop neither listener accepts, so a fresh connection to either port is
            // refused.
            Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", TillPort));
            Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", TerminalPort));
            // Restarted so that Dispose has a running agent to stop.
            Start(); // for Dispose
        }

        [Fact]
        public void PurchaseFromTillIsAnsweredByTerminal()
        {
            Start();
            using (TcpClient till = Connect(TillPort))
            {
                NetworkStream s = till.GetStream();
                Send(s, "<TransferAmount OperID=\"0001\" Type1=\"48\" Amount1=\"12500\"/>");
                Assert.Equal("Not open", Receive(s, "MethodResult").GetAttribute("RejectInfo"));
                Send(s, "<Open/>");
                Send(s, "<TransferAmount OperID=\"0001\" Type1=\"48\" Amount1=\"12500\"/>");
                // Once the till has sent Open, the same purchase is answered with a LocalMode
                // whose TotalAmount equals Amount1.
                XmlElement result = Receive(s, "LocalMode");
                Assert.Equal("0", result.GetAttribute("Result"));
                Assert.Equal("12500", result.GetAttribute("TotalAmount"));
            }
        }

        [Fact]
        public void MalformedXmlIsAnsweredWithAnError()
        {
            Start();
            using (TcpClient till = Connect(TillPort))
            {
                // The frame length matches the truncated body, so only the XML itself is invalid.
                Send(till.GetStream(), "<TransferAmount Amount1=");
                XmlElement error = Receive(till.GetStream(), "Error");
                Assert.Equal("1", error.GetAttribute("Code"));
                Assert.StartsWith("Malformed XML", error.GetAttribute("Message"));
            }
        }

        [Fact]
        public void TerminalThatTellsItsIdServesTillsThatNameIt()
        {
            Start();
            using (TcpClient terminal = Connect(TerminalPort))
            using (TcpClient till = Connect(TillPort))
            {
                // Raw ASCII with no length header; the pause gives the agent time to register the
                // terminal before the list is checked.
                terminal.GetStream().Write(Encoding.ASCII.GetBytes("cT42"), 0, 4);
                Thread.Sleep(500);
                // Each entry in the terminal list holds the terminal's IP address at index 1.
                Assert.Contains(MultiterminalXMLHandler.MultiTerminalService.GetTerminals(), t => t[1] == "127.0.0.1");
                NetworkStream s = till.GetStream();
                Send(s, "<Open TerminalID=\"T42\"/>");
                Receive(s, "MethodResult");
                Send(s, "<Administration TerminalID=\"T42\" AdmCode=\"12592\" OperID=\"0001\"/>");
                Assert.Equal("0", Receive(s, "LocalMode").GetAttribute("Result"));
                Send(s, "<TransferAmount Amount1=\"100\"/>"); // this till's own converter was never opened
                Assert.Equal("0", Receive(s, "MethodResult").GetAttribute("Result"));
            }
        }

        [Fact]
        public void TrayMenuOpensMultiterminalAndPayAtTableWindows()
        {
            Assert.False(string.IsNullOrEmpty(display), "run under xvfb-run");
            Environment.SetEnvironmentVariable("DISPLAY", display);
            // Background STA thread, since Windows Forms needs STA and with DISPLAY set OnStart
            // does not return; IsBackground keeps it from holding the test process open.
            Thread loop = new Thread(() => Invoke(agent, "OnStart", new object[] { new string[0] })) { IsBackground = true };
            loop.SetApartmentState(ApartmentState.STA);
            loop.Start();
            Connect(TillPort).Close();
            NotifyIcon icon = (NotifyIcon)typeof(Agent).GetField("notifyIcon", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            foreach (MenuItem item in icon.ContextMenu.MenuItems)
                if (item.Text == "Multiterminal Config" || item.Text == "OnePay@Table") item.PerformClick();
            foreach (string field in new[] { "_multiterminal", "_onePayTableWindow" })
            {
                Form window = null;
                // Polls each static field for up to about five seconds, because the clicks are
                // handled on the agent's UI thread.
                for (int i = 0; i < 50 && window == null; i++, Thread.Sleep(100))
                    window = (Form)typeof(Agent).GetField(field, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                Assert.NotNull(window);
            }
        }

        [Fact]
        public void UnhandledExceptionIsLogged()
        {
            Logger.LogDir = LogDir;
            Type program = typeof(Agent).Assembly.GetType("BaxiAgentService.Program");
            // The handler is static, so it is called directly with a null sender and a
            // non-terminating exception.
            Invoke(program, "CurrentDomain_UnhandledException", null, new UnhandledExceptionEventArgs(new InvalidOperationException("boom-1234"), false));
            Assert.Contains("BaxiAgentService.UnhandledException", File.ReadAllText(Logger.LogFile));
            Assert.Contains("boom-1234", File.ReadAllText(Logger.LogFile));
            // Started only so that Dispose has a running agent to stop.
            Start(); // for Dispose
        }
    }
}

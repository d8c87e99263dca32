/*
 * Init stores the settings and must run before StartListening, which binds, starts accepting and
 * arms the poll timer. Accepted sockets become AutoConnectedTerminal objects. Each has its own
 * receive chain: one BeginReceive at a time, with the next posted only after the previous read was
 * handled. Removal from TerminalList is the one place where a link closes and the handler is told
 * false. Receive errors, send errors, the poll and StopListening all lead there.
 */
using BaxiAgentService;
using BaxiAgentService.Interfaces;
using BaxiAgentService.PropertyHandlers;
using MessageToolkit.Log;
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace MessageConverter
{
    /// <summary>
    /// The listener the terminals connect to. Each accepted connection becomes an
    /// AutoConnectedTerminal in TerminalList (keyed by IpAndPortNoDots) and is announced through the
    /// handler given to Init; what it sends is handed to BaxiCore.HandleClientMessage. A poll every
    /// timeoutPolling ms drops a terminal silent for longer than linkTimeout, and one that has not
    /// told its id within handShakeTimeout.
    /// </summary>
    public class TcpServerSocket
    {
        private static TcpServerSocket _instance;
        public static TcpServerSocket Instance
        {
            // The instance is created on first access.
            get { return _instance ?? (_instance = new TcpServerSocket()); }
        }

        /// <summary>
        /// Keyed by IpAndPortNoDots, so two connections from one address differ by port.
        /// </summary>
        public ConcurrentDictionary<string, IAutoConnectedTerminal> TerminalList = new ConcurrentDictionary<string, IAutoConnectedTerminal>();

        private IPEndPoint _endPoint;
        private Action<IAutoConnectedTerminal, bool> _terminalHandled;
        private int _sendDelay, _linkTimeout, _timeoutPolling, _maxConnections, _handShakeTimeout;
        private Socket _listener;
        private Timer _poll;

        /// <summary>
        /// enableTls only causes a log line; the link stays plain TCP.
        /// </summary>
        public void Init(IPEndPoint endPoint, bool enableTls, Action<IAutoConnectedTerminal, bool> terminalHandled, int sendDelay, int linkTimeout, int timeoutPolling, int maxConnections, int handShakeTimeout)
        {
            _endPoint = endPoint;
            _terminalHandled = terminalHandled;
            _sendDelay = sendDelay;
            _linkTimeout = linkTimeout;
            _timeoutPolling = timeoutPolling;
            _maxConnections = maxConnections;
            _handShakeTimeout = handShakeTimeout;
            if (enableTls)
                Logger.Msg("TcpServerSocket.Init", "EnableTls is set, but terminal links run without TLS here");
        }

        public bool StartListening()
        {
            try
            {
                _listener = new Socket(_endPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                _listener.Bind(_endPoint);
                // The listen backlog reuses the connection limit.
                _listener.Listen(_maxConnections);
                _listener.BeginAccept(AcceptCallback, _listener);
                // The first poll comes after one interval, and then one comes every
                // _timeoutPolling ms.
                _poll = new Timer(Poll, null, _timeoutPolling, _timeoutPolling);
                Logger.Msg("TcpServerSocket.StartListening", "Listening for terminals on " + _endPoint);
                return true;
            }
            catch (Exception ex)
            {
                Logger.Msg("TcpServerSocket.StartListening", ex.ToString());
                return false;
            }
        }

        private void AcceptCallback(IAsyncResult ar)
        {
            Socket listener = (Socket)ar.AsyncState;
            Socket handler;
            try
            {
                handler = listener.EndAccept(ar);
                // Accepting is re-armed before this connection is set up. If EndAccept throws, as
                // it does once the listener is closed, no new accept is posted and accepting
                // stops.
                listener.BeginAccept(AcceptCallback, listener);
            }
            catch (Exception ex)
            {
                Logger.Msg("TcpServerSocket.AcceptCallback", ex.Message);
                return;
            }
            // The limit counts every listed terminal, identified or not. With a limit of 4 and 4
            // listed, a fifth connection is closed at once.
            if (TerminalList.Count >= _maxConnections)
            {
                Logger.Msg("TcpServerSocket.AcceptCallback", "Max connections reached; refused " + handler.RemoteEndPoint);
                handler.Close();
                return;
            }
            AutoConnectedTerminal term = new AutoConnectedTerminal(handler);
            // The terminal is listed before the handler runs, so the handler and the poll can
            // already see it.
            TerminalList[term.IpAndPortNoDots] = term;
            Logger.Msg("TcpServerSocket.AcceptCallback", "Terminal connected from " + handler.RemoteEndPoint);
            _terminalHandled?.Invoke(term, true);
            Receive(term);
        }

        private void Receive(AutoConnectedTerminal term)
        {
            try
            {
                // The whole 8192-byte buffer is offered, so one read returns at most that many
                // bytes.
                term.Socket.BeginReceive(term.ReceiveBuffer, 0, term.ReceiveBuffer.Length, SocketFlags.None, ReceiveCallback, term);
            }
            catch (Exception)
            {
                RemoveSocketConnection(term);
            }
        }

        private void ReceiveCallback(IAsyncResult ar)
        {
            AutoConnectedTerminal term = (AutoConnectedTerminal)ar.AsyncState;
            int read;
            try
            {
                read = term.Socket.EndReceive(ar);
            }
            catch (Exception)
            {
                // A failed receive is treated like a closed connection.
                read = 0;
            }
            // Zero bytes means the peer closed the link.
            if (read <= 0)
            {
                RemoveSocketConnection(term);
                return;
            }
            // The link timeout counts only from the first receive; before that, only the handshake
            // timeout can drop the terminal.
            term.LastReceiveTimeStamp = DateTime.Now;
            // Each read becomes one TerminalResponse holding exactly the bytes read, copied out of
            // the shared receive buffer.
            term.Response = new TerminalResponse(term.ReceiveBuffer.Take(read).ToArray());
            try
            {
                // Handler errors are logged and swallowed so the receive chain below keeps
                // running.
                BaxiAgentService.BaxiCore.Instance.HandleClientMessage(term);
            }
            catch (Exception ex)
            {
                Logger.Msg("TcpServerSocket.ReceiveCallback", ex.ToString());
            }
            // The next read is posted only now, so one terminal's messages are handled one after
            // another.
            Receive(term);
        }

        public void StartSending(IAutoConnectedTerminal terminal, byte[] buffer)
        {
            AutoConnectedTerminal term = (AutoConnectedTerminal)terminal;
            try
            {
                // The delay blocks the calling thread before each send.
                if (_sendDelay > 0) Thread.Sleep(_sendDelay);
                term.Socket.Send(buffer);
            }
            catch (Exception ex)
            {
                Logger.Msg("TcpServerSocket.StartSending", ex.Message);
                // A failed send drops the terminal like a lost link.
                RemoveSocketConnection(term);
            }
        }

        public void RemoveSocketConnection(IAutoConnectedTerminal terminal)
        {
            IAutoConnectedTerminal removed;
            // TryRemove lets only the first caller close the socket and raise the handler with
            // false; later calls for the same terminal return here.
            if (!TerminalList.TryRemove(terminal.IpAndPortNoDots, out removed)) return;
            try
            {
                ((AutoConnectedTerminal)terminal).Socket.Close();
            }
            catch (Exception)
            {
            }
            Logger.Msg("TcpServerSocket.RemoveSocketConnection", "Terminal removed: " + terminal.IpAndPortNoDots + " " + terminal.TerminalId);
            _terminalHandled?.Invoke(terminal, false);
        }

        private void Poll(object state)
        {
            DateTime now = DateTime.Now;
            // Enumerating a ConcurrentDictionary allows the removals made inside this loop.
            foreach (IAutoConnectedTerminal term in TerminalList.Values)
            {
                // With _linkTimeout 60000, a terminal last heard 61 s ago counts as silent.
                bool silent = term.LastReceiveTimeStamp.HasValue && (now - term.LastReceiveTimeStamp.Value).TotalMilliseconds > _linkTimeout;
                // This applies only while no id is known. StartHandShake is set on accept, so with
                // _handShakeTimeout 10000 an unidentified terminal goes after about 10 s.
                bool noHandShake = string.IsNullOrEmpty(term.TerminalId) && term.StartHandShake.HasValue && (now - term.StartHandShake.Value).TotalMilliseconds > _handShakeTimeout;
                if (silent || noHandShake)
                {
                    Logger.Msg("TcpServerSocket.Poll", (silent ? "Link timeout: " : "Handshake timeout: ") + term.IpAndPortNoDots);
                    RemoveSocketConnection(term);
                }
            }
        }

        public void StopListening()
        {
            // The timer goes first so no poll runs during shutdown.
            _poll?.Dispose();
            _listener?.Close();
            // Each remaining terminal is closed and reported to the handler with false.
            foreach (IAutoConnectedTerminal term in TerminalList.Values)
                RemoveSocketConnection(term);
        }
    }

    /// <summary>
    /// Len always equals the buffer length, because the buffer is copied to size in
    /// ReceiveCallback.
    /// </summary>
    public class TerminalResponse : ITerminalResponse
    {
        public TerminalResponse(byte[] buffer)
        {
            Buffer = buffer;
            Len = buffer.Length;
        }

        public byte[] Buffer { get; private set; }
        public int Len { get; private set; }
    }

    public class AutoConnectedTerminal : IAutoConnectedTerminal
    {
        internal readonly Socket Socket;
        /// <summary>
        /// Each read fills at most this buffer, and the buffer is reused for every read on this
        /// terminal.
        /// </summary>
        internal readonly byte[] ReceiveBuffer = new byte[8192];
        /// <summary>
        /// Replaced on each receive; SetTerminalId reads the latest one.
        /// </summary>
        internal TerminalResponse Response;

        public AutoConnectedTerminal(Socket socket)
        {
            Socket = socket;
            IPEndPoint remote = (IPEndPoint)socket.RemoteEndPoint;
            IpAddressStr = remote.Address.ToString();
            IpAndPortNoDots = IpAddressStr.Replace(".", "").Replace(":", "") + remote.Port;
            // This starts the handshake clock that Poll checks until an id is set.
            StartHandShake = DateTime.Now;
        }

        public string IpAddressStr { get; private set; }
        public string IpAndPortNoDots { get; private set; }
        public string TerminalId { get; private set; }
        public ITerminalResponse ResponseFromTerminal { get { return Response; } }
        public PrineTix.MessageConverter Converter { get; set; }
        public DateTime? StartHandShake { get; set; }
        public DateTime? LastReceiveTimeStamp { get; set; }

        /// <summary>
        /// The identification message is byte 99 followed by the terminal id in ASCII.
        /// </summary>
        public void SetTerminalId()
        {
            // The first byte is skipped. Bytes 99 followed by "T12 " give "T12", and a one-byte
            // message gives an empty id.
            TerminalId = Encoding.ASCII.GetString(Response.Buffer, 1, Response.Len - 1).Trim();
            // The id also reaches the converter, when one has been assigned.
            if (Converter != null) Converter.TerminalID = TerminalId;
        }
    }
}

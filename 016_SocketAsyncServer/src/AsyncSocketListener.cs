/*
 * Runs a TCP server for ECR clients. StartListening binds to Settings.LocalEndPoint, listens, and
 * starts an accept loop in AcceptCallback. The loop registers each connection in ConnectedClients
 * under its remote endpoint string and then re-arms itself. StartSending looks a client up by that
 * string and sends bytes asynchronously, with SendCallback completing the send. Settings must be
 * assigned before StartListening, and StopListening closes only the listening socket.
 */
using System.Linq;

namespace SocketAsyncServer
{
    public class AsyncSocketListener
    {
        /// <summary>
        /// Backing field for Instance, created on first read and shared by every caller after that.
        /// </summary>
        private static AsyncSocketListener _instance;
        public SocketListenerSettings Settings;
        /// <summary>
        /// Replaced with an empty dictionary on every StartListening call, so clients registered
        /// earlier are dropped from it.
        /// </summary>
        public System.Collections.Concurrent.ConcurrentDictionary<string, ConnectedClient> ConnectedClients; //key: ClientPort + ip
        public static AsyncSocketListener Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new AsyncSocketListener();
                }

                return _instance;
            }
        }
        private System.Net.Sockets.Socket _listener;

        public void StartListening()
        {
            // Create a TCP/IP socket.
            _listener = new System.Net.Sockets.Socket(Settings.LocalEndPoint.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);
            ConnectedClients = new System.Collections.Concurrent.ConcurrentDictionary<string, ConnectedClient>();

            // Bind the socket to the local endpoint and listen for incoming connections.
            try
            {
                _listener.Bind(Settings.LocalEndPoint);
                _listener.Listen(Settings.Backlog);

                System.Console.WriteLine("Waiting for ECR to connect...");
                // Only one accept is pending at a time. AcceptCallback starts the next one, and
                // although the listener is passed as state, the callback reads _listener instead.
                _listener.BeginAccept(
                    new System.AsyncCallback(AcceptCallback), _listener);
            }
            catch (System.Exception e)
            {
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.StartListening", string.Format("Error on StartListening method: {0}\n", e.Message));
                // The full exception text goes to the console only when watchProgramFlow is 1; the
                // log keeps just the message.
                if (BaxiAgentService.PropertyHandlers.Setting.watchProgramFlow == 1) System.Console.WriteLine(e.ToString());
            }
        }

        public void AcceptCallback(System.IAsyncResult ar)
        {
            try
            {
                System.Net.Sockets.Socket listener = _listener;
                System.Net.Sockets.Socket handler = listener.EndAccept(ar);

                ConnectedClient client = new ConnectedClient(handler);
                if (ConnectedClients == null)
                {
                    ConnectedClients = new System.Collections.Concurrent.ConcurrentDictionary<string, ConnectedClient>();
                }
                // TryAdd returns false when the same endpoint string is already present. The new
                // ConnectedClient is then not stored, the old entry stays, and res logs false.
                bool res = ConnectedClients.TryAdd(client.RemoteEndPointStr, client);

                System.Console.WriteLine("ECR socket connected from client: " + client.RemoteEndPointStr);
                // The next BeginAccept comes after these log calls, so it runs only if everything
                // above succeeded; an exception goes to the catch without starting another accept.
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.AcceptCallback", string.Format("ECR socket connected from client: {0} - {1}", client.RemoteEndPointStr, res));

                // Start accept new connect
                listener.BeginAccept(
                    new System.AsyncCallback(AcceptCallback), listener);
            }
            catch (System.Exception e)
            {
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.AcceptCallback", string.Format("Error on AcceptCallback method: {0}\n", e.Message));
                if (BaxiAgentService.PropertyHandlers.Setting.watchProgramFlow == 1) System.Console.WriteLine(e.ToString());
            }
        }

        public void StartSending(string remoteEndPointStr, byte[] data)
        {
            try
            {
                // Scans the values for a matching RemoteEndPointStr instead of indexing by key.
                // With no match, FirstOrDefault returns a default pair whose Value is null, so
                // handler is null and nothing is sent or logged.
                System.Net.Sockets.Socket handler = ConnectedClients.FirstOrDefault(x => x.Value?.RemoteEndPointStr == remoteEndPointStr).Value?.Socket;

                if (handler != null)
                {
                    // The socket is passed as state so SendCallback can call EndSend on it; the
                    // whole array is sent from offset 0.
                    handler.BeginSend(data, 0, data.Length, 0, new System.AsyncCallback(SendCallback), handler);
                }
            }
            catch (System.Exception ex)
            {
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.StartSending", "Cannot send message: ECR was disconnected.");
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.StartSending", "Exception on AsyncSocketListener StartSending: " + ex.Message);
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.StartSending", ex.StackTrace);
                if (BaxiAgentService.PropertyHandlers.Setting.watchProgramFlow == 1) System.Console.WriteLine(ex.ToString());
            }
        }

        private void SendCallback(System.IAsyncResult ar)
        {
            // Declared outside the try so the catch can report the remote endpoint of the failed
            // send, or that no socket was obtained.
            System.Net.Sockets.Socket handler = null;
            try
            {
                // Retrieve the socket from the state object.
                handler = (System.Net.Sockets.Socket)ar.AsyncState;

                // Complete sending the data to the remote device.
                int bytesSent = handler.EndSend(ar);
                System.Console.WriteLine("AsyncSocketListener.SendCallback - Sent {0} bytes to client.", bytesSent);

            }
            catch (System.Exception e)
            {
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.SendCallback", "Error on SendCallback method: ECR was disconnected.\n");
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.SendCallback,  " + (handler == null ? "Handler is null" : "Id: " + handler?.RemoteEndPoint.ToString()), "Execption: " + e.ToString());

                if (BaxiAgentService.PropertyHandlers.Setting.watchProgramFlow == 1) System.Console.WriteLine(e.ToString());
            }
        }

        public void StopListening()
        {
            // Only SocketException is caught here; other exceptions reach the caller, where
            // SocketListenerCore.StopListen logs them.
            try
            {
                // Null before the first StartListening; after this method the field still refers
                // to the disposed socket.
                if (_listener != null)
                {
                    _listener.Close();
                    _listener.Dispose();
                }
            }
            catch (System.Net.Sockets.SocketException ex)
            {
                if (BaxiAgentService.PropertyHandlers.Setting.watchProgramFlow == 1) System.Console.Write(ex.Message);
                MessageToolkit.Log.Logger.Msg("AsyncSocketListener.StopListening", ex.Message);
            }
        }
    }
}

/*
 * Each accepted till socket gets its own background thread. That thread first waits up to about a
 * second for its endpoint string to appear in AsyncSocketListener.Instance.ConnectedClients, and
 * goes on even if it never does. It then reads length-prefixed messages and passes each complete
 * one to SocketListenerCore.OnReceive. When the stream ends or a read throws, the client removes
 * itself from ConnectedClients, closes the socket and logs the disconnect.
 */
using System.Net.Sockets;

namespace SocketAsyncServer
{
    /// <summary>
    /// One till connection. It reads length-prefixed messages and hands each whole message to
    /// SocketListenerCore.OnReceive; when the till goes away it leaves ConnectedClients.
    /// </summary>
    public class ConnectedClient
    {
        public Socket Socket { get; private set; }
        public string RemoteEndPointStr { get; private set; }

        private readonly NetworkStream _stream;

        public ConnectedClient(Socket socket)
        {
            Socket = socket;
            RemoteEndPointStr = socket.RemoteEndPoint.ToString();
            _stream = new NetworkStream(socket);
            // The thread starts last because ReceiveLoop reads _stream and RemoteEndPointStr,
            // which must already be set.
            new System.Threading.Thread(ReceiveLoop) { IsBackground = true }.Start();
        }

        private void ReceiveLoop()
        {
            // The listener registers the client just after creating it; replies look it up there.
            for (int i = 0; i < 100 && !(AsyncSocketListener.Instance.ConnectedClients?.ContainsKey(RemoteEndPointStr) ?? false); i++)
                System.Threading.Thread.Sleep(10);
            try
            {
                byte[] prefix = new byte[PrefixHandler.Settings.ReceivePrefixLength];
                while (ReadFully(prefix))
                {
                    // With a 2-byte prefix of 0x01 0x2C, the body is 300 bytes. A zero length
                    // gives an empty array, which ReadFully accepts at once, so an empty message
                    // is still passed on.
                    byte[] message = new byte[PrefixHandler.MessageLength(prefix)];
                    if (!ReadFully(message)) break;
                    SocketListenerCore.Instance.OnReceive(this, new DataHolder { RemoteEndPointStr = RemoteEndPointStr, dataMessageReceived = message });
                }
            }
            catch (System.Exception e)
            {
                MessageToolkit.Log.Logger.Msg("ConnectedClient.ReceiveLoop", e.Message);
            }
            ConnectedClient removed;
            AsyncSocketListener.Instance.ConnectedClients?.TryRemove(RemoteEndPointStr, out removed);
            Socket.Close();
            MessageToolkit.Log.Logger.Msg("ConnectedClient.ReceiveLoop", "ECR disconnected: " + RemoteEndPointStr);
        }

        private bool ReadFully(byte[] buffer)
        {
            int read = 0;
            while (read < buffer.Length)
            {
                int n = _stream.Read(buffer, read, buffer.Length - read);
                // Read returns 0 once the till closes its side, so a half-read prefix or body ends
                // the loop instead of spinning.
                if (n <= 0) return false;
                read += n;
            }
            return true;
        }
    }
}

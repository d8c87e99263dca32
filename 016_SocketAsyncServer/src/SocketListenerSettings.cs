namespace SocketAsyncServer
{
    /// <summary>
    /// How the till listener listens and frames its messages: each message is preceded by its
    /// length, big-endian, in ReceivePrefixLength (incoming) or SendPrefixLength (outgoing) bytes.
    /// </summary>
    public class SocketListenerSettings
    {
        public SocketListenerSettings(System.Net.IPEndPoint localEndPoint, int backlog, int receivePrefixLength, int sendPrefixLength, int bufferSize)
        {
            LocalEndPoint = localEndPoint;
            Backlog = backlog;
            ReceivePrefixLength = receivePrefixLength;
            SendPrefixLength = sendPrefixLength;
            BufferSize = bufferSize;
        }

        public System.Net.IPEndPoint LocalEndPoint { get; private set; }
        public int Backlog { get; private set; }
        public int ReceivePrefixLength { get; private set; }
        public int SendPrefixLength { get; private set; }
        public int BufferSize { get; private set; }
    }
}

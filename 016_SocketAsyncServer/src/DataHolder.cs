namespace SocketAsyncServer
{
    /// <summary>
    /// One message to or from a till, with the till's remote endpoint.
    /// </summary>
    public class DataHolder
    {
        public string RemoteEndPointStr;
        public byte[] dataMessageReceived;
        public byte[] dataMessageSend;
    }
}

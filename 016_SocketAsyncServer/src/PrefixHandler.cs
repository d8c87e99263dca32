namespace SocketAsyncServer
{
    /// <summary>
    /// Reads the big-endian length prefix of an incoming message.
    /// </summary>
    public static class PrefixHandler
    {
        public static SocketListenerSettings Settings;

        public static int MessageLength(byte[] prefix)
        {
            int length = 0;
            for (int i = 0; i < Settings.ReceivePrefixLength; i++)
                length = (length << 8) | prefix[i];
            return length;
        }
    }
}

/*
 * Wraps AsyncSocketListener in a singleton created on first use. Start passes Settings to
 * PrefixHandler and the listener and starts listening, SendMessage adds a length prefix and hands
 * the frame to StartSending, and OnReceive forwards received data to OnReceivedMessage
 * subscribers. Settings must be set before Start or SendMessage.
 */
namespace SocketAsyncServer
{
    public class SocketListenerCore
    {
        private static SocketListenerCore _instance;
        public static SocketListenerCore Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new SocketListenerCore();
                }

                return _instance;
            }
        }

        public delegate void InputEventHandler(object sender, DataHolder dataholder, bool abort);
        public event InputEventHandler OnReceivedMessage;
        public SocketListenerSettings Settings { get; set; }

        public void OnReceive(ConnectedClient client, DataHolder dataHolder)
        {
            // The client becomes the event's sender and abort is always false; with no subscribers
            // the data goes nowhere.
            if (this.OnReceivedMessage != null) this.OnReceivedMessage(client, dataHolder, false);
        }

        public void Start()
        {
            System.Net.IPEndPoint localEndpoint = new System.Net.IPEndPoint(System.Net.IPAddress.Any, BaxiAgentService.PropertyHandlers.Setting.AgentServerPort);
            PrefixHandler.Settings = Settings;
            AsyncSocketListener.Instance.Settings = Settings;
            AsyncSocketListener.Instance.StartListening();
        }

        public void SendMessage(DataHolder data)
        {
            // Messages without a target endpoint are skipped without any log.
            if (!string.IsNullOrEmpty(data.RemoteEndPointStr))
            {
                int msgLength = data.dataMessageSend.Length;
                // GetBytes on an int yields four bytes in machine order, and reversing them on
                // little-endian hosts makes the prefix big-endian. Example: a 300-byte message
                // gives 00 00 01 2C, and with SendPrefixLength 4 the frame is those bytes followed
                // by the 300 payload bytes, 304 in all.
                byte[] msgLengthArray = System.BitConverter.GetBytes(msgLength);
                byte[] arrayMsgToSend = new byte[Settings.SendPrefixLength + msgLength];

                if (System.BitConverter.IsLittleEndian)
                {
                    System.Array.Reverse(msgLengthArray);
                }

                System.Buffer.BlockCopy(msgLengthArray, 0, arrayMsgToSend, 0, Settings.SendPrefixLength);
                System.Buffer.BlockCopy(data.dataMessageSend, 0, arrayMsgToSend, Settings.SendPrefixLength, msgLength);
                AsyncSocketListener.Instance.StartSending(data.RemoteEndPointStr, arrayMsgToSend);
            }
        }

        public void StopListen()
        {
            try
            {
                AsyncSocketListener.Instance.StopListening();
            }
            catch (System.Exception ex)
            {
                MessageToolkit.Log.Logger.Msg("SocketListenerCore.StopListen", ex.ToString());
            }
        }
    }
}

using BaxiAgentService.PropertyHandlers;
using MessageToolkit.Log;
using MessageToolkit.Miscellaneous;
using SocketAsyncServer;
using System.Net;

namespace AgentCore
{
    /// <summary>
    /// The till side of the agent: reads the agent server's port and address from BaxiAgent.ini
    /// (defaults 6002 and 127.0.0.1), listens on that port through SocketListenerCore, and hands
    /// every till message to Core.
    /// </summary>
    public class BaxiAgentWorker
    {
        public BaxiAgentCore Core { get; private set; }

        public void Run()
        {
            IniHandler ini = new IniHandler();
            Setting.AgentServerPort = ini.GetIniFileEntryValueInt("AgentServerPort");
            if (Setting.AgentServerPort == -1)
            {
                Setting.AgentServerPort = 6002;
            }
            Setting.MultiTerminalServerIpAddress = ini.GetIniFileEntryValueStr("MultiTerminalServerIpAddress");
            if (Setting.MultiTerminalServerIpAddress == string.Empty)
            {
                Setting.MultiTerminalServerIpAddress = "127.0.0.1";
            }
            Logger.Msg("BaxiAgentWorker.Run", "AgentServerPort==" + Setting.AgentServerPort);

            Core = new BaxiAgentCore();
            SocketListenerCore.Instance.Settings = new SocketListenerSettings(new IPEndPoint(IPAddress.Any, Setting.AgentServerPort), 100, 4, 4, 8192);
            SocketListenerCore.Instance.OnReceivedMessage += Core.HandleEcrMessage;
            SocketListenerCore.Instance.Start();
        }

        public void StopListening()
        {
            SocketListenerCore.Instance.OnReceivedMessage -= Core.HandleEcrMessage;
            SocketListenerCore.Instance.StopListen();
            Core.Dispose();
        }
    }
}

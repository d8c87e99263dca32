/*
 * Runs a singleton TCP listener that accepts auto-connected terminals, registers or removes them
 * with MultiTerminalService, and forwards their received bytes to each terminal's converter. Start
 * configures TcpServerSocket with TerminalHandled as the connect/disconnect callback, then blocks
 * on StopBaxiCore until StopListening signals it. Outbound sends and disconnects look up a
 * terminal in TcpServerSocket's list by terminal id or by IpAndPortNoDots.
 */
using BaxiAgentService.Interfaces;
using BaxiAgentService.PropertyHandlers;
using MessageConverter;
using MessageToolkit.Log;
using System;
using System.Linq;
using System.Net;
using System.Threading;
using MultiterminalXMLHandler;

namespace BaxiAgentService
{
    public class BaxiCore
    {
        private static BaxiCore _instance;

        public static BaxiCore Instance
        {
            get
            {
                // The instance is created on first access.
                return _instance ?? (_instance = new BaxiCore());
            }
        }
        /// <summary>
        /// The start listening is waiting until the class is terminated.
        /// If the class doesn't waiting, the TCP/IP listener will closed.
        /// </summary>
        public void Start()
        {
            var ep = new IPEndPoint(IPAddress.Any, Setting.BaxiCorePort);
            TcpServerSocket.Instance.Init(ep, Convert.ToBoolean(Setting.EnableTls), TerminalHandled, Setting.LinkSendMessageDelay, Setting.LinkTimeout, Setting.LinkTimeoutPolling, Setting.LinkMaxConnections, Setting.HandShakeTimeout);
            // If listening cannot start, the process exits with code 1; when watchProgramFlow is 1
            // it first waits for a console line.
            if (!TcpServerSocket.Instance.StartListening())
            {
                //Get here if check for closing.
                if (Setting.watchProgramFlow == 1)
                    Console.ReadLine(); //Hold the window open
                Environment.Exit(1);
            }

            // StopBaxiCore is set only by StopListening.
            StopBaxiCore.WaitOne();
        }
        

        /// <summary>
        /// On connect (toAdd true), the terminal is registered for delegate communication using its
        /// address strings and this service's port. On disconnect it is removed by id and address.
        /// Either way, OnHandleTerminal subscribers are then told with the same flag.
        /// </summary>
        private void TerminalHandled(IAutoConnectedTerminal term, bool toAdd)
        {
            if (toAdd)
            {
                MultiTerminalService.AddNewTerminalForDelegateComm(term.IpAndPortNoDots, term.IpAddressStr, Setting.DelegateCommunication.ToString(), Setting.BaxiCorePort.ToString());
                OnHandleTerminal?.Invoke(term, true);
            }
            else
            {
                MultiTerminalService.RemoveAutoConnectedTerminal(term.TerminalId, term.IpAndPortNoDots, term.IpAddressStr);
                OnHandleTerminal?.Invoke(term, false);
            }
        }

        public void HandleClientMessage(IAutoConnectedTerminal terminal)
        {
            // A first byte of 99 triggers SetTerminalId. Listeners are notified, and the message
            // is forwarded, only if the resulting id is non-empty, so otherwise that message is
            // not passed on. Any other first byte is forwarded directly.
            if (terminal.ResponseFromTerminal.Buffer[0] == 99)
            {
                terminal.SetTerminalId();
                if (OnTerminalIdReceived != null && !string.IsNullOrEmpty(terminal.TerminalId))
                    OnTerminalIdReceived(terminal);
                if (!string.IsNullOrEmpty(terminal.TerminalId))
                    SendMessageToBaxiNet(terminal);
            }
            else
            {
                SendMessageToBaxiNet(terminal);
            }
        }

        private void SendMessageToBaxiNet(IAutoConnectedTerminal term)
        {
            // Len tells the converter how many bytes of Buffer to use.
            term.Converter.BaxiCtrl.CoreReceiveMessageFromTerminal(term.ResponseFromTerminal.Buffer, term.ResponseFromTerminal.Len);
        }

        public void StopListening()
        {
            Logger.Msg("BaxiCore.StopListening", "Stopping");
            try
            {
                TcpServerSocket.Instance.StopListening();
                // Waits one second after stopping the socket before releasing Start. If an
                // exception is thrown, it is logged and the event is not set, so Start keeps
                // waiting.
                Thread.Sleep(1000);
                StopBaxiCore.Set();
            }
            catch (Exception ex)
            {
                Logger.Msg("BaxiCore.StopListening", ex.ToString());
            }
        }

        public bool IsOpenDelegate(string terminalId)
        {
            return TcpServerSocket.Instance.TerminalList.Any(x => x.Value.TerminalId == terminalId);
        }

       

        public void SendMessageToTerminalDelegate(string terminalId, byte[] buffer, int length)
        {
            // Either a terminal id or an IpAndPortNoDots value may be passed. With no match,
            // FirstOrDefault returns a default pair whose Value is null.
            var keyAndTerminal = TcpServerSocket.Instance.TerminalList.FirstOrDefault(x => x.Value.TerminalId == terminalId || x.Value.IpAndPortNoDots == terminalId); //TerminalId is a unique value
            if (keyAndTerminal.Value == null) return; // Not open or not found
            TcpServerSocket.Instance.StartSending(keyAndTerminal.Value, buffer);
        }


        public void CoreDisconnectTerminal(string terminalId)
        {
            var term = TcpServerSocket.Instance.TerminalList.FirstOrDefault(x => x.Value.TerminalId == terminalId || x.Value.IpAndPortNoDots == terminalId)
                                                                            .Value; //TerminalId is a unique value
            if (term == null) return; //Not open or not found
            term.StartHandShake = null;
            term.LastReceiveTimeStamp = null;
            TcpServerSocket.Instance.RemoveSocketConnection(term);
        }

        /// <summary>
        /// Starts unsignaled; one Set releases one waiting Start call.
        /// </summary>
        private static AutoResetEvent StopBaxiCore = new AutoResetEvent(false);

        public event TerminalHandlingEvent OnHandleTerminal;

        public event TerminalIdReceivedEventHandler OnTerminalIdReceived;

    }
}

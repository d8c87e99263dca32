/*
 * Hooks the caller's handlers to the BaxiCore singleton, starts its listener on a background
 * thread, and on stop halts the listener and unhooks the same handlers.
 */
using BaxiAgentService;
using System.Threading;

namespace BaxiCore
{
    /// <summary>
    /// Runs BaxiCore's listener on its own thread, since BaxiCore.Start blocks until stopped.
    /// </summary>
    public class BaxiCoreWorker
    {
        /// <summary>
        /// These handlers are kept so StopListening can remove exactly the delegates that Run
        /// added.
        /// </summary>
        private TerminalHandlingEvent _onHandle;
        private TerminalIdReceivedEventHandler _onId;

        public void Run(TerminalHandlingEvent onHandleTerminal, TerminalIdReceivedEventHandler onTerminalIdReceived)
        {
            _onHandle = onHandleTerminal;
            _onId = onTerminalIdReceived;
            BaxiAgentService.BaxiCore.Instance.OnHandleTerminal += _onHandle;
            BaxiAgentService.BaxiCore.Instance.OnTerminalIdReceived += _onId;
            Thread thread = new Thread(BaxiAgentService.BaxiCore.Instance.Start);
            // As a background thread it does not keep the process alive after the foreground
            // threads end.
            thread.IsBackground = true;
            thread.Start();
        }

        public void StopListening()
        {
            BaxiAgentService.BaxiCore.Instance.StopListening();
            BaxiAgentService.BaxiCore.Instance.OnHandleTerminal -= _onHandle;
            BaxiAgentService.BaxiCore.Instance.OnTerminalIdReceived -= _onId;
        }
    }
}

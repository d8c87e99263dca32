/*
 * Each till message is decoded from UTF-8, parsed as XML and passed to one converter's Input. The
 * converter is the till's own, created on first contact by NewConverter, unless the root names a
 * registered terminal. Every converter made by NewConverter reports through Output, which sends
 * the XML back over SocketListenerCore. Terminals get a converter in HandleAutoConnectedTerminal
 * but become reachable by id only after SetTerminalId puts them in _terminals.
 */
using BaxiAgentService.Interfaces;
using MessageToolkit.Log;
using Converter = PrineTix.MessageConverter;
using SocketAsyncServer;
using System;
using System.Collections.Concurrent;
using System.Text;
using System.Xml;

namespace AgentCore
{
    /// <summary>
    /// Joins tills and terminals. Each till connection gets its own MessageConverter; a message
    /// whose root carries TerminalID goes to the converter of the connected terminal with that id
    /// instead. Results go back to the till that sent the request (broadcasts to every till). A
    /// message that is not XML is answered with the converter's error message.
    /// </summary>
    public class BaxiAgentCore : IDisposable
    {
        /// <summary>
        /// Till converters keyed by the till's remote endpoint string; only these are disposed in
        /// Dispose.
        /// </summary>
        private readonly ConcurrentDictionary<string, Converter> _ecrConverters = new ConcurrentDictionary<string, Converter>();
        /// <summary>
        /// Terminals keyed by the id they reported; an entry appears only after SetTerminalId.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAutoConnectedTerminal> _terminals = new ConcurrentDictionary<string, IAutoConnectedTerminal>();

        public void HandleEcrMessage(object sender, DataHolder dataHolder, bool abort)
        {
            string ecr = dataHolder.RemoteEndPointStr;
            // The first message from an endpoint creates its converter, and later messages reuse
            // it.
            Converter converter = _ecrConverters.GetOrAdd(ecr, key => NewConverter(key));
            XmlDocument xml = new XmlDocument();
            try
            {
                xml.LoadXml(Encoding.UTF8.GetString(dataHolder.dataMessageReceived));
            }
            catch (XmlException ex)
            {
                Logger.Msg("BaxiAgentCore.HandleEcrMessage", "Malformed XML from " + ecr + ": " + ex.Message);
                // The error is raised on the till's own converter, so its Output sends the error
                // back to this till.
                converter.RaiseError(1, "Malformed XML: " + ex.Message, ecr);
                return;
            }
            IAutoConnectedTerminal terminal;
            // GetAttribute returns an empty string when the attribute is absent, which keeps the
            // message on the till's converter.
            string terminalId = xml.DocumentElement.GetAttribute("TerminalID");
            // An unknown id, or a terminal without a converter, also falls back to the till's
            // converter.
            if (terminalId != string.Empty && _terminals.TryGetValue(terminalId, out terminal) && terminal.Converter != null)
            {
                // The terminal converter answers whichever till addressed it last, because Output
                // sends to converter.EcrId.
                terminal.Converter.EcrId = ecr;
                converter = terminal.Converter;
            }
            converter.Input(xml);
        }

        private Converter NewConverter(string ecr)
        {
            Converter converter = new Converter();
            converter.EcrId = ecr;
            // Every converter shares this one Output handler; the sender tells Output which
            // converter spoke.
            converter.OnOutput += Output;
            return converter;
        }

        private void Output(object sender, XmlDocument xml, bool broadcast)
        {
            Converter converter = (Converter)sender;
            byte[] data = Encoding.UTF8.GetBytes(xml.OuterXml);
            if (broadcast)
            {
                // The broadcast goes to each client key that AsyncSocketListener knows at this
                // moment.
                foreach (string ecr in AsyncSocketListener.Instance.ConnectedClients.Keys)
                    SocketListenerCore.Instance.SendMessage(new DataHolder { RemoteEndPointStr = ecr, dataMessageSend = data });
            }
            else
            {
                SocketListenerCore.Instance.SendMessage(new DataHolder { RemoteEndPointStr = converter.EcrId, dataMessageSend = data });
            }
        }

        /// <summary>A connecting terminal gets its own converter; a leaving one loses it.</summary>
        public void HandleAutoConnectedTerminal(object term, bool toAdd)
        {
            IAutoConnectedTerminal terminal = (IAutoConnectedTerminal)term;
            if (toAdd)
            {
                // The converter starts with an empty EcrId and gets a till only when one addresses
                // this terminal.
                terminal.Converter = NewConverter(string.Empty);
                terminal.Converter.IsTerminalConnected = true;
            }
            else
            {
                IAutoConnectedTerminal removed;
                // A terminal that never reported an id has no _terminals entry to remove.
                if (!string.IsNullOrEmpty(terminal.TerminalId)) _terminals.TryRemove(terminal.TerminalId, out removed);
                terminal.Converter?.Dispose();
            }
        }

        public void SetTerminalId(object term)
        {
            IAutoConnectedTerminal terminal = (IAutoConnectedTerminal)term;
            // A later terminal reporting the same id replaces the earlier entry.
            _terminals[terminal.TerminalId] = terminal;
            Logger.Msg("BaxiAgentCore.SetTerminalId", "Terminal " + terminal.TerminalId + " at " + terminal.IpAndPortNoDots);
        }

        public void Dispose()
        {
            // Terminal converters are disposed when their terminal leaves, not here.
            foreach (Converter converter in _ecrConverters.Values) converter.Dispose();
            _ecrConverters.Clear();
        }
    }
}

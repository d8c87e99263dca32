/*
 * Wraps a conversion layer as a two-way pipe: XML given to Input is queued down and flushed at
 * once, and documents the layer sends up are relayed to OnOutput subscribers with their broadcast
 * flag. Dispose drops all subscribers and the layer, so later Input, RaiseError or BaxiCtrl calls
 * would throw.
 */
using BBS.BAXI;
using PrineTix.Conversion;
using System;
using System.Xml;

namespace PrineTix
{
    public class MessageConverter : IDisposable
    {
        public event OutputEventHandler OnOutput;
        public bool IsTerminalConnected { get; set; }
        public string TerminalID { get; set; }
        public string EcrId { get; set; }
        public bool IsPayAtTable { get; set; }

        private ConversionLayer conversionLayer;
        private int instanceId;
        public int InstanceId
        {
            get { return instanceId; }
        }

        public BaxiCtrl BaxiCtrl
        {
            get { return conversionLayer.Baxi; }
        }

        public MessageConverter()
        {
            conversionLayer = new ConversionLayer();
            conversionLayer.OnSendUp += OnSendUp;
            // A random non-negative int, not checked for uniqueness against other instances.
            instanceId = new Random().Next();
        }

        private void OnSendUp(object sender, SendUpEventArgs e)
        {
            Output(e.XmlDocument, e.Broadcast);
        }

        public void Input(XmlDocument xml)
        {
            conversionLayer.SendDownQueue(xml);
            conversionLayer.FlushQueue();
        }

        public void Output(XmlDocument xml, bool broadcast)
        {
            // There may be no subscriber, including after ClearOutput or Dispose has removed them
            // all.
            if (OnOutput != null)
                OnOutput(this, xml, broadcast);
        }

        public void RaiseError(int code, string message, string ecrid = "", string terminalId = "")
        {
            conversionLayer.RaiseError(code, message, ecrid, terminalId);
        }

        public void ClearOutput()
        {
            // Removes every subscriber at once, not just one, because the event field is reset
            // from inside the class.
            OnOutput = null;
        }

        public void Dispose()
        {
            OnOutput = null;
            conversionLayer.Dispose();
            conversionLayer = null;
        }
    }
}

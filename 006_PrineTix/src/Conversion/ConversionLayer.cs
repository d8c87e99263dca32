/*
 * Till XML is queued by SendDownQueue and run later, in arrival order, by FlushQueue. SendDown
 * maps the root to a BaxiCtrl call and answers with a MethodResult. The control's callbacks and
 * RaiseError go through SendUp, which turns any object's public properties into XML attributes.
 * Every result leaves through OnSendUp, and there broadcast is always false.
 */
using BBS.BAXI;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml;

namespace PrineTix.Conversion
{
    /// <summary>
    /// Turns till XML into calls on the terminal control and the control's callbacks back into XML.
    /// A request is an element named after the control's method (Open, Close, TransferAmount,
    /// Administration) whose attributes fill the method's arguments by name, e.g.
    /// &lt;TransferAmount OperID="0001" Type1="48" Amount1="12500"/&gt;. Each call is answered with
    /// &lt;MethodResult Method="..." Result="1|0" RejectInfo="..."/&gt;, and each callback is sent up as an
    /// element named after it (LocalMode, DisplayText, PrintText, TLDReceived, LastFinancialResult)
    /// with its values as attributes.
    /// </summary>
    class ConversionLayer : IDisposable
    {
        /// <summary>
        /// This is the only way out: both call results and callbacks reach the owner through this
        /// event.
        /// </summary>
        public event EventHandler<SendUpEventArgs> OnSendUp;

        /// <summary>
        /// Shared between the enqueuing thread and FlushQueue, so every access takes its lock.
        /// </summary>
        private readonly Queue<XmlDocument> downQueue = new Queue<XmlDocument>();

        public BaxiCtrl Baxi { get; private set; }

        public ConversionLayer()
        {
            Baxi = new BaxiCtrl();
            // Each callback's event arguments become the attributes of an element named after the
            // callback.
            Baxi.OnDisplayText += (s, e) => SendUp("DisplayText", e, false);
            Baxi.OnPrintText += (s, e) => SendUp("PrintText", e, false);
            Baxi.OnLocalMode += (s, e) => SendUp("LocalMode", e, false);
            Baxi.OnTLDReceived += (s, e) => SendUp("TLDReceived", e, false);
            Baxi.OnLastFinancialResult += (s, e) => SendUp("LastFinancialResult", e, false);
        }

        public void SendDownQueue(XmlDocument xml)
        {
            lock (downQueue) downQueue.Enqueue(xml);
        }

        /// <summary>
        /// Runs until the queue is empty, including items enqueued while it runs.
        /// </summary>
        public void FlushQueue()
        {
            while (true)
            {
                XmlDocument xml;
                // The lock covers only the dequeue; the control call below runs outside it, so
                // callers can keep enqueuing.
                lock (downQueue)
                {
                    if (downQueue.Count == 0) return;
                    xml = downQueue.Dequeue();
                }
                SendDown(xml.DocumentElement);
            }
        }

        private void SendDown(XmlElement request)
        {
            int result;
            switch (request.Name)
            {
                case "Open": result = Baxi.Open(); break;
                case "Close": result = Baxi.Close(); break;
                case "TransferAmount": result = Baxi.TransferAmount(Fill(new TransferAmountArgs(), request)); break;
                case "Administration": result = Baxi.Administration(Fill(new AdministrationArgs(), request)); break;
                default:
                    // EcrId and TerminalID come from the request's own attributes, and each is
                    // empty when absent; no MethodResult follows.
                    RaiseError(2, "Unknown request: " + request.Name, request.GetAttribute("EcrId"), request.GetAttribute("TerminalID"));
                    return;
            }
            XmlDocument doc = new XmlDocument();
            XmlElement answer = doc.CreateElement("MethodResult");
            answer.SetAttribute("Method", request.Name);
            answer.SetAttribute("Result", result.ToString());
            // RejectInfo is filled only when the control returns 0.
            answer.SetAttribute("RejectInfo", result == 0 ? Baxi.MethodRejectInfo : string.Empty);
            doc.AppendChild(answer);
            OnSendUp?.Invoke(this, new SendUpEventArgs { XmlDocument = doc });
        }

        /// <summary>
        /// Attributes whose names match no public property are ignored. Each value is converted to
        /// the property's type, e.g. "12500" for a numeric property; a value that cannot convert
        /// throws out of FlushQueue.
        /// </summary>
        private static T Fill<T>(T args, XmlElement request)
        {
            foreach (XmlAttribute attribute in request.Attributes)
            {
                PropertyInfo property = typeof(T).GetProperty(attribute.Name);
                if (property != null)
                    property.SetValue(args, Convert.ChangeType(attribute.Value, property.PropertyType));
            }
            return args;
        }

        private void SendUp(string name, object values, bool broadcast)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement element = doc.CreateElement(name);
            // Every public property becomes an attribute. A byte array is written as Base64, and a
            // null value becomes an empty string.
            foreach (PropertyInfo property in values.GetType().GetProperties())
            {
                object value = property.GetValue(values);
                element.SetAttribute(property.Name, value is byte[] bytes ? Convert.ToBase64String(bytes) : Convert.ToString(value));
            }
            doc.AppendChild(element);
            OnSendUp?.Invoke(this, new SendUpEventArgs { XmlDocument = doc, Broadcast = broadcast });
        }

        public void RaiseError(int code, string message, string ecrid, string terminalId)
        {
            // An anonymous object gives the attributes Code, Message, EcrId and TerminalId through
            // SendUp's reflection.
            SendUp("Error", new { Code = code, Message = message, EcrId = ecrid, TerminalId = terminalId }, false);
        }

        public void Dispose()
        {
            // Subscribers are cleared first, so callbacks raised while the control closes are not
            // sent up.
            OnSendUp = null;
            Baxi.Close();
            Baxi.Dispose();
        }
    }
}

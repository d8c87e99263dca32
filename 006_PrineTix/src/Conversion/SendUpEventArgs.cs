/*
 * Event data pairing an outgoing XML document with a flag that says whether to broadcast it.
 */
using System;
using System.Xml;

namespace PrineTix.Conversion
{
    class SendUpEventArgs : EventArgs
    {
        public XmlDocument XmlDocument { get; set; }
        public bool Broadcast { get; set; }
    }
}

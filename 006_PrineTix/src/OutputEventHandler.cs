using System.Xml;

namespace PrineTix
{
    /// <summary>
    /// Hands one XML result up to the till side; broadcast results go to every till.
    /// </summary>
    public delegate void OutputEventHandler(object sender, XmlDocument xml, bool broadcast);
}

/*
 * Every public method loads the XML file, or an empty MultiTerminal root when the file is missing.
 * Changes are saved back inside one lock, so a load, edit and save never interleave with another
 * one in this process. Terminals are added and replaced by Id. They are removed by either of two
 * keys and read as string triples.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace MultiterminalXMLHandler
{
    /// <summary>
    /// Keeps the multiterminal configuration file: one &lt;Terminal&gt; element a terminal, with its
    /// key (IpAndPortNoDots, or the terminal id), address, delegate-communication flag and port.
    /// </summary>
    public static class MultiTerminalService
    {
        private static readonly object _lock = new object();

        /// <summary>
        /// The file sits beside the program unless the caller changes the path before the first
        /// use.
        /// </summary>
        public static string ConfigFile { get; set; } = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MultiTerminalConfig.xml");

        public static void AddNewTerminalForDelegateComm(string id, string ipAddress, string delegateCommunication, string port)
        {
            lock (_lock)
            {
                XDocument doc = Load();
                // Removing any element with the same Id first means that adding again replaces the
                // entry instead of duplicating it.
                doc.Root.Elements("Terminal").Where(t => (string)t.Attribute("Id") == id).Remove();
                doc.Root.Add(new XElement("Terminal", new XAttribute("Id", id), new XAttribute("IpAddress", ipAddress),
                    new XAttribute("DelegateCommunication", delegateCommunication), new XAttribute("Port", port)));
                doc.Save(ConfigFile);
            }
        }

        public static void RemoveAutoConnectedTerminal(string terminalId, string ipAndPortNoDots, string ipAddress)
        {
            lock (_lock)
            {
                XDocument doc = Load();
                // An element goes when its Id equals the address key, or equals the terminal id
                // when one is known; ipAddress is not used in the match.
                doc.Root.Elements("Terminal").Where(t => (string)t.Attribute("Id") == ipAndPortNoDots
                    || (!string.IsNullOrEmpty(terminalId) && (string)t.Attribute("Id") == terminalId)).Remove();
                doc.Save(ConfigFile);
            }
        }

        /// <summary>The configured terminals as (Id, IpAddress, Port).</summary>
        public static List<string[]> GetTerminals()
        {
            lock (_lock)
            {
                // A missing attribute gives null in its slot of the array.
                return Load().Root.Elements("Terminal").Select(t => new[] { (string)t.Attribute("Id"), (string)t.Attribute("IpAddress"), (string)t.Attribute("Port") }).ToList();
            }
        }

        private static XDocument Load()
        {
            // Without a file, an empty root is returned; the first save then creates the file.
            return File.Exists(ConfigFile) ? XDocument.Load(ConfigFile) : new XDocument(new XElement("MultiTerminal"));
        }
    }
}

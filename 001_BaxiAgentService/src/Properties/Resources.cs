/*
 * Exposes the embedded tray icon.
 */
using System.Drawing;

namespace BaxiAgentService.Properties
{
    internal static class Resources
    {
        /// <summary>The tray icon, embedded from Properties/IconBaxiAgent.ico.</summary>
        internal static Icon IconBaxiAgent
        {
            // A new Icon is built from the resource stream on each read.
            get { return new Icon(typeof(Resources).Assembly.GetManifestResourceStream("BaxiAgentService.Properties.IconBaxiAgent.ico")); }
        }
    }
}

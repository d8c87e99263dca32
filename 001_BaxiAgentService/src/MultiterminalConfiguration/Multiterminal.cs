using MultiterminalXMLHandler;
using System.Windows.Forms;

namespace MultiterminalConfiguration
{
    /// <summary>
    /// The multiterminal configuration window: the agent server's address and port, and the
    /// terminals in the multiterminal configuration file.
    /// </summary>
    public class Multiterminal : Form
    {
        public readonly ListView Terminals = new ListView();

        public Multiterminal(string serverIpAddress, int serverPort)
        {
            Text = "Multiterminal Config - " + serverIpAddress + ":" + serverPort;
            Width = 480;
            Height = 300;
            Terminals.Dock = DockStyle.Fill;
            Terminals.View = View.Details;
            Terminals.Columns.Add("Id", 160);
            Terminals.Columns.Add("IP address", 160);
            Terminals.Columns.Add("Port", 80);
            foreach (string[] terminal in MultiTerminalService.GetTerminals())
                Terminals.Items.Add(new ListViewItem(terminal));
            Controls.Add(Terminals);
        }
    }
}

using MessageConverter;
using System.Linq;
using System.Windows.Forms;

namespace BaxiOnePayAtTable.Ui
{
    /// <summary>
    /// The OnePay@Table window: the terminals connected to the agent right now, with their ids.
    /// </summary>
    public class Main : Form
    {
        public readonly ListBox Terminals = new ListBox();

        public Main()
        {
            Text = "OnePay@Table";
            Width = 360;
            Height = 260;
            Terminals.Dock = DockStyle.Fill;
            foreach (var terminal in TcpServerSocket.Instance.TerminalList.Values.OrderBy(t => t.IpAndPortNoDots))
                Terminals.Items.Add((terminal.TerminalId ?? "(no id)") + "  " + terminal.IpAddressStr);
            Controls.Add(Terminals);
        }
    }
}

using System;

namespace BaxiAgentService.Interfaces
{
    /// <summary>
    /// A terminal that connected to the agent by itself (delegate communication).
    /// </summary>
    public interface IAutoConnectedTerminal
    {
        string IpAddressStr { get; }
        /// <summary>Address and port without dots or colons, e.g. 1270015123 for 127.0.0.1:5123.</summary>
        string IpAndPortNoDots { get; }
        string TerminalId { get; }
        ITerminalResponse ResponseFromTerminal { get; }
        PrineTix.MessageConverter Converter { get; set; }
        DateTime? StartHandShake { get; set; }
        DateTime? LastReceiveTimeStamp { get; set; }
        /// <summary>Takes the terminal id from an identification message (first byte 99).</summary>
        void SetTerminalId();
    }

    public interface ITerminalResponse
    {
        byte[] Buffer { get; }
        int Len { get; }
    }
}

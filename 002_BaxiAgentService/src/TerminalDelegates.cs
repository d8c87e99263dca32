namespace BaxiAgentService
{
    /// <summary>Raised when a terminal connects (toAdd true) or goes away (false).</summary>
    public delegate void TerminalHandlingEvent(object term, bool toAdd);

    /// <summary>Raised when a connected terminal has told its terminal id.</summary>
    public delegate void TerminalIdReceivedEventHandler(object term);
}

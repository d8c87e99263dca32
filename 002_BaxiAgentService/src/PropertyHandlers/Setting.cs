namespace BaxiAgentService.PropertyHandlers
{
    /// <summary>
    /// The agent's settings for this run, filled from BaxiAgent.ini at start.
    /// </summary>
    public static class Setting
    {
        public static string BaxiAgentLogPath;
        /// <summary>Port the terminals connect to (BaxiCore).</summary>
        public static int BaxiCorePort;
        /// <summary>Port the tills connect to (the agent server).</summary>
        public static int AgentServerPort;
        public static string MultiTerminalServerIpAddress;
        public static int LinkSendMessageDelay;
        public static int LinkMaxConnections;
        public static int LinkTimeoutPolling;
        public static int LinkTimeout;
        public static int HandShakeTimeout;
        public static int EnableTls;
        public static int PanHashConversion;
        public static int DelegateCommunication;
        public static int watchProgramFlow;
    }
}

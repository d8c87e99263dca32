/*
 * Holds the native service status values.
 */
using System.Runtime.InteropServices;

namespace BaxiAgentService
{
    /// <summary>The Windows service status record handed to SetServiceStatus.</summary>
    public enum ServiceState
    {
        /// <summary>
        /// These are the Windows SERVICE_STATUS dwCurrentState constants; the numbers must not
        /// change.
        /// </summary>
        SERVICE_STOPPED = 0x00000001,
        SERVICE_START_PENDING = 0x00000002,
        SERVICE_STOP_PENDING = 0x00000003,
        SERVICE_RUNNING = 0x00000004,
        SERVICE_CONTINUE_PENDING = 0x00000005,
        SERVICE_PAUSE_PENDING = 0x00000006,
        SERVICE_PAUSED = 0x00000007,
    }

    /// <summary>
    /// Sequential layout keeps the seven fields in the order and size that the native
    /// SERVICE_STATUS structure expects when marshalled.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct ServiceStatus
    {
        public int dwServiceType;
        public ServiceState dwCurrentState;
        public int dwControlsAccepted;
        public int dwWin32ExitCode;
        public int dwServiceSpecificExitCode;
        public int dwCheckPoint;
        public int dwWaitHint;
    }
}

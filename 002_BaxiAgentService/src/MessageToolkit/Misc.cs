using System;

namespace MessageToolkit.Miscellaneous
{
    public static class Misc
    {
        public static bool IsRunningLinux()
        {
            PlatformID p = Environment.OSVersion.Platform;
            return p == PlatformID.Unix || p == PlatformID.MacOSX;
        }

        /// <summary>
        /// Mono always answers false for Environment.UserInteractive; there a run with a display
        /// (DISPLAY set) counts as interactive, and one without as a service.
        /// </summary>
        public static bool UserInteractive
        {
            get { return Environment.UserInteractive || (IsRunningLinux() && !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))); }
        }
    }
}

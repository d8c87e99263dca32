using System;
using System.IO;

namespace MessageToolkit.Miscellaneous
{
    /// <summary>
    /// Reads "Name=Value" entries from BaxiAgent.ini beside the program; lines starting with ';'
    /// or '#' and [section] lines are skipped, and names are matched without regard to case.
    /// </summary>
    public class IniHandler
    {
        public string FileName { get; set; } = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BaxiAgent.ini");

        /// <summary>The entry's value, or an empty string when the file or entry is missing.</summary>
        public string GetIniFileEntryValueStr(string name)
        {
            if (!File.Exists(FileName)) return string.Empty;
            foreach (string line in File.ReadAllLines(FileName))
            {
                string l = line.Trim();
                int eq = l.IndexOf('=');
                if (eq <= 0 || l.StartsWith(";") || l.StartsWith("#")) continue;
                if (string.Equals(l.Substring(0, eq).Trim(), name, StringComparison.OrdinalIgnoreCase))
                    return l.Substring(eq + 1).Trim();
            }
            return string.Empty;
        }

        /// <summary>The entry as a number, or -1 when it is missing or not a number.</summary>
        public int GetIniFileEntryValueInt(string name)
        {
            int value;
            return int.TryParse(GetIniFileEntryValueStr(name), out value) ? value : -1;
        }
    }
}

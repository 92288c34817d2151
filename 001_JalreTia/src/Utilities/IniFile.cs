using System;
using System.IO;

namespace JalreTia.Utilities
{
    /// <summary>
    /// Reads values of an INI file ("[Section]" lines and "Key=Value" lines), as the profile functions of Windows
    /// read them: section and key names without regard to case, the value trimmed, "" when the file, the section
    /// or the key is missing. The file is read at each call.
    /// </summary>
    public class IniFile
    {
        public string Path;

        public IniFile(string iniPath)
        {
            Path = iniPath;
        }

        public string IniReadValue(string section, string key)
        {
            if (!File.Exists(Path)) return "";
            bool inSection = false;
            foreach (string raw in File.ReadAllLines(Path))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase);
                    continue;
                }
                int eq = line.IndexOf('=');
                if (inSection && eq > 0 && String.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                {
                    return line.Substring(eq + 1).Trim();
                }
            }
            return "";
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// The most recently used files, kept in the global settings as entries "path;type", the
    /// most recent last.
    /// </summary>
    public static class MRUFiles
    {
        private const string SettingName = "MRUFiles";
        private const int MaxCount = 10;

        /// <summary>All entries ("path;type"), the most recent last.</summary>
        public static string[] GetAllMRUFiles()
        {
            object value = Settings.GlobalSettings.GetValue(SettingName);
            if (value is string[] entries) return (string[])entries.Clone();
            if (value is string text) return text.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            return new string[0];
        }

        /// <summary>Puts <paramref name="path"/> at the end as the most recent file; an older entry of the same path goes.</summary>
        public static void AddPath(string path, string fileType)
        {
            if (string.IsNullOrWhiteSpace(path)) return;
            List<string> entries = GetAllMRUFiles().Where(e => !string.Equals(PathOf(e), path, StringComparison.OrdinalIgnoreCase)).ToList();
            entries.Add(path + ";" + fileType);
            if (entries.Count > MaxCount) entries.RemoveRange(0, entries.Count - MaxCount);
            Settings.GlobalSettings.SetValue(SettingName, entries.ToArray());
        }

        private static string PathOf(string entry)
        {
            int separator = entry.LastIndexOf(';');
            return (separator > 1 ? entry.Substring(0, separator) : entry).Trim();
        }
    }
}

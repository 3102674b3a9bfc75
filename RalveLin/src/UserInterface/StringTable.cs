using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Texts of the user interface by string id, per language and category. The Japanese texts of the
    /// ids that the code reads are shipped in this assembly (StringTable.tsv, read once); more entries
    /// come from AddString; an id without an entry gives the id itself back.
    /// </summary>
    public static class StringTable
    {
        /// <summary>
        /// The kinds of text that one string id can have.
        /// </summary>
        public enum Category
        {
            Text,
            Info,
            Description,
            Menu,
            StatusInfo,
            Action
        }

        private static readonly Dictionary<(string language, string id, Category category), string> strings = new Dictionary<(string, string, Category), string>();
        private static string activeLanguage = "japanese";

        /// <summary>
        /// Reads the shipped table: a tab-separated text whose header names the categories of its
        /// columns after the id column; an empty cell is no entry, "\n" in a text is a line break.
        /// </summary>
        static StringTable()
        {
            using (Stream stream = typeof(StringTable).Assembly.GetManifestResourceStream("RalveLin.StringTable.tsv"))
            using (StreamReader reader = new StreamReader(stream, Encoding.UTF8))
            {
                string[] header = reader.ReadLine().Split('\t');
                Category[] categories = new Category[header.Length];
                for (int i = 1; i < header.Length; i++) categories[i] = (Category)Enum.Parse(typeof(Category), header[i]);
                for (string line = reader.ReadLine(); line != null; line = reader.ReadLine())
                {
                    string[] cells = line.Split('\t');
                    for (int i = 1; i < cells.Length; i++)
                    {
                        if (cells[i].Length > 0) strings[("japanese", cells[0], categories[i])] = cells[i].Replace("\\n", "\n");
                    }
                }
            }
        }

        /// <summary>
        /// The setting that keeps the active language between sessions.
        /// </summary>
        internal const string LanguageSetting = "StringTable.ActiveLanguage";

        /// <summary>
        /// The language whose entries GetString returns ("japanese", "english", ...); kept in the
        /// global settings.
        /// </summary>
        public static string ActiveLanguage
        {
            get { return activeLanguage; }
            set
            {
                SetLanguage(value);
                Settings.GlobalSettings.SetValue(LanguageSetting, activeLanguage);
            }
        }

        /// <summary>
        /// Takes the language read from the global settings.
        /// </summary>
        internal static void SetLanguage(string language)
        {
            activeLanguage = string.IsNullOrEmpty(language) ? "japanese" : language;
        }

        public static void AddString(string language, string id, Category category, string text)
        {
            lock (strings)
            {
                strings[(language ?? activeLanguage, id, category)] = text;
            }
        }

        public static string GetString(string id)
        {
            return GetString(id, Category.Text);
        }

        public static string GetString(string id, Category category)
        {
            if (id == null) return string.Empty;
            lock (strings)
            {
                if (strings.TryGetValue((activeLanguage, id, category), out string text)) return text;
            }
            return id;
        }

        public static string GetFormattedString(string id, params object[] args)
        {
            string format = GetString(id);
            if (args == null || args.Length == 0) return format;
            try
            {
                return string.Format(CultureInfo.CurrentCulture, format, args);
            }
            catch (FormatException)
            {
                // an id without a table entry has no placeholders: the arguments are appended
                return format + ": " + string.Join(", ", args);
            }
        }
    }
}

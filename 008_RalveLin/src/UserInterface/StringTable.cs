using System;
using System.Collections.Generic;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Texts of the user interface by string id, per language and category. The translation tables
    /// are not part of the kernel: entries come from AddString; an id without an entry gives the id
    /// itself back.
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

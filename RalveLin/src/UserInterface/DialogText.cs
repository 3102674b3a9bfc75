using System;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Dialog and message texts: the callers pass the (Japanese) text itself. No translation table
    /// is part of the kernel, so the text is returned as given.
    /// </summary>
    public static class DialogText
    {
        public static string Get(string text)
        {
            return text ?? string.Empty;
        }

        public static string Format(string format, params object[] args)
        {
            string text = Get(format);
            if (args == null || args.Length == 0) return text;
            return string.Format(CultureInfo.CurrentCulture, text, args);
        }
    }
}

using System;
using System.Drawing;
using System.IO;

namespace RalveLin.Actions
{
    /// <summary>
    /// Writing a layout or model as a 2D drawing file (format by extension or filter index).
    /// </summary>
    public static class ExportDrawingOperations
    {
        private static readonly string[] formats = { "dxf", "svg", "pdf" };

        /// <summary>The format of <paramref name="fileName"/>: its extension, else the format of the filter index (1-based).</summary>
        public static string GetFormat(string fileName, int filterIndex)
        {
            string extension = System.IO.Path.GetExtension(fileName ?? string.Empty).TrimStart('.').ToLowerInvariant();
            if (Array.IndexOf(formats, extension) >= 0) return extension;
            if (filterIndex >= 1 && filterIndex <= formats.Length) return formats[filterIndex - 1];
            return null;
        }

        /// <summary>The file name with the extension of <paramref name="format"/>.</summary>
        public static string EnsureExtension(string fileName, string format)
        {
            if (string.IsNullOrEmpty(format)) return fileName;
            if (string.Equals(System.IO.Path.GetExtension(fileName), "." + format, StringComparison.OrdinalIgnoreCase)) return fileName;
            return fileName + "." + format;
        }

        public static bool Write(Project project, string fileName, string format, Layout layout, Color? background)
        {
            throw new NotImplementedException();
        }
    }
}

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
        // the order of the export dialog's filter: 1 native, 2 DWG, 3 DXF, 4 JWW
        private static readonly string[] formats = { "jdc", "dwg", "dxf", "jww" };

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

        /// <summary>Writes <paramref name="project"/> in <paramref name="format"/>; false for a format it does not write.
        /// The project already holds the drawing (the layout is flattened by the caller), so <paramref name="layout"/> and
        /// <paramref name="background"/> are not needed by these formats.</summary>
        public static bool Write(Project project, string fileName, string format, Layout layout, Color? background)
        {
            if (project == null || string.IsNullOrEmpty(fileName)) return false;
            switch (format)
            {
                case "jdc":
                    return project.WriteToFile(fileName);
                case "dxf":
                case "dwg":
                    new DXF.Export().WriteFlatPatternFile(project, fileName, project.GetActiveModel()?.DisplayLengthUnit ?? Model.Units.Millimeters);
                    return true;
                case "jww":
                    Jww.JwwFileWriter.Write(fileName, Jww.JwwProjectConverter.ToDocument(project));
                    return true;
            }
            return false;
        }
    }
}

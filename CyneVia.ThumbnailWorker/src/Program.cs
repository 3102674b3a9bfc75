/*
 * Renders a saved project's preview view to a PNG thumbnail and reports the outcome as the process
 * exit code. Main checks and clamps the arguments and sets up per-process settings before reading
 * the project. It then saves the image to a unique temporary file and moves it over the output.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using RalveLin;
using RalveLin.Forms;

namespace CyneVia.ThumbnailWorker;

internal static class Program
{
    [STAThread]
    private static int Main(string[] args)
    {
        // Exit codes: 2 too few arguments, 3 missing project, 4 non-numeric size, 5 unreadable
        // project, 1 any other exception, 0 success.
        if (args.Length < 4) return 2;
        try
        {
            var projectFileName = Path.GetFullPath(args[0]);
            var outputFileName = Path.GetFullPath(args[1]);
            if (!File.Exists(projectFileName)) return 3;
            if (!int.TryParse(args[2], out var width) || !int.TryParse(args[3], out var height)) return 4;
            // For example, 2000 becomes 1024 and 10 becomes 64.
            width = Math.Clamp(width, 64, 1024);
            height = Math.Clamp(height, 64, 1024);

            ConfigureReadOnlySettings();
            var project = Project.ReadFromFile(projectFileName);
            if (project is null) return 5;

            var outputDirectory = Path.GetDirectoryName(outputFileName);
            if (!string.IsNullOrWhiteSpace(outputDirectory)) Directory.CreateDirectory(outputDirectory);
            var temporaryFileName = outputFileName + "." + Guid.NewGuid().ToString("N") + ".tmp";
            try
            {
                var preview = project.CreatePreviewView();
                using var bitmap = preview switch
                {
                    ModelView modelView => PaintToOpenGL.PaintToBitmap(modelView, width, height, 1.1, 0d, (Color?)null, 0d, 0d, 0d, 0d, false, 0d, 0.25),
                    LayoutView layoutView => layoutView.CreatePreviewBitmap(width, height),
                    _ => throw new NotSupportedException("The saved active view cannot be rendered as a thumbnail."),
                };
                bitmap.Save(temporaryFileName, ImageFormat.Png);
                // The output is replaced only after the PNG has been saved in full.
                File.Move(temporaryFileName, outputFileName, overwrite: true);
            }
            finally
            {
                // After a successful move the temporary file is already gone, so this only removes
                // leftovers from a failed render or save.
                TryDelete(temporaryFileName);
            }
            return 0;
        }
        catch (InvalidDataException)
        {
            // Project.ReadFromFile refuses a file that is not a readable drawing this way.
            return 5;
        }
        catch (Exception exception)
        {
            Console.Error.WriteLine(exception);
            return 1;
        }
    }

    private static void ConfigureReadOnlySettings()
    {
        SettingsGlobalFileName.neverSaveGlobalSettings = true;
        SettingsGlobalFileName.GetGlobalSettingsFileName += GetTemporarySettingsFileName;
        var settings = Settings.GlobalSettings;
        if (settings.ContainsSetting("DontUse.WindowsForms"))
            settings.RemoveSetting("DontUse.WindowsForms");
        // Removing the setting first makes its value true whether or not it existed before.
        settings.AddSetting("DontUse.WindowsForms", true);
    }

    private static string GetTemporarySettingsFileName()
    {
        // The process id keeps workers running at the same time from sharing a settings file.
        return Path.Combine(Path.GetTempPath(), "CyneVia", "PreviewWorkers", $"CyneVia.ThumbnailWorker.{Environment.ProcessId}.json");
    }

    private static void TryDelete(string fileName)
    {
        try { File.Delete(fileName); }
        catch { }
    }
}

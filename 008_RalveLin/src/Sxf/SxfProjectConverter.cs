namespace RalveLin.Sxf;

/// <summary>
/// Reads an SXF drawing (.sfc/.p21) into a new project: the converter program reads the file
/// (<see cref="SxfNativeReader"/>), then its records become the project's layers and objects.
/// </summary>
public static class SxfProjectConverter
{
    public static async Task<Project> ReadAsync(string fileName, CancellationToken cancellation = default)
    {
        SxfDocument document = await SxfNativeReader.ReadAsync(fileName, cancellation);
        cancellation.ThrowIfCancellationRequested();
        return ToProject(document);
    }

    /// <summary>The records of <paramref name="document"/> as a project (the inverse of <see cref="SxfProjectExporter"/>).</summary>
    public static Project ToProject(SxfDocument document)
    {
        throw new NotImplementedException(); // the SXF record mapping belongs to the exchange-format work
    }
}

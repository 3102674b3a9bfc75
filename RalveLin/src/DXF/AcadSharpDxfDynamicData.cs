/*
 * Writes a CadDocument to DXF through ACadSharp and, when dynamic block data is on, rewrites the
 * text output to add or remove extended-data groups. Write first gathers tagged 3D polylines and
 * attributed inserts from every block record. If none are found, it writes straight to the output.
 * Otherwise the DXF goes to a temp file, is read back as code/value pairs, grouped into records
 * that each start at a code 0 pair, and each record is adjusted in Flush before being copied out;
 * the finally block deletes the temp file.
 */
using System.Globalization;
using System.IO;
using System.Text;
using Path = System.IO.Path;
using ACadSharp;
using ACadSharp.Entities;
using ACadSharp.IO;
using ACadSharp.XData;
using ACadSharp.Tables;

namespace RalveLin.DXF;

internal static class AcadSharpDxfDynamicData
{
    private const string EntityTag = "AcDbBlockRepETag";
    private const string ArrayTag = "AcDbBlockArrayActionTag";

    internal static void Write(CadDocument document, Stream output, bool dynamicBlocks)
    {
        // Maps a hex handle string to the entity's single 32-bit tag value and whether it also has
        // the array tag; keys ignore case, and a repeated handle makes Add throw.
        Dictionary<string, (int Uid, bool Array)> tags = new(StringComparer.OrdinalIgnoreCase);
        if (dynamicBlocks)
        {
            foreach (Entity entity in document.BlockRecords.SelectMany(b => b.Entities))
            {
                // Only these entities are kept, which are the ones that are written as POLYLINE or
                // INSERT followed by a SEQEND.
                if (entity is not Polyline3D && !(entity is Insert insert && insert.Attributes.Count > 0))
                {
                    continue;
                }

                if (entity.ExtendedData.TryGet(EntityTag, out ExtendedData? ed))
                {
                    tags.Add(entity.Handle.ToString("X", CultureInfo.InvariantCulture), (
                        ed.Records.OfType<ExtendedDataInteger32>().Single().Value,
                        entity.ExtendedData.TryGet(ArrayTag, out _)));
                }
            }
        }

        if (tags.Count == 0)
        {
            WriteDocument(output, document, dynamicBlocks);
            return;
        }

        // The GUID makes the name unique, and CreateNew throws rather than reuse an existing file.
        string path = Path.Combine(Path.GetTempPath(), "jdc-dxf-" + Guid.NewGuid().ToString("N") + ".tmp");
        try
        {
            using (FileStream temp = new(path, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                WriteDocument(temp, document, dynamicBlocks);
            }

            using StreamReader sr = new(path, Encoding.UTF8, true);
            using StreamWriter output2 = new(output, new UTF8Encoding(false), 4096, true);
            List<(string Code, string Value)> record = [];
            // Carries state across records: it is set at a tagged POLYLINE or INSERT and cleared
            // at the next SEQEND.
            string? compoundHandle = null;
            string? line;
            while ((line = sr.ReadLine()) != null)
            {
                // DXF text alternates a code line and a value line, so a file ending on a code
                // line throws.
                string value = sr.ReadLine() ?? throw new InvalidDataException("DXFのグループ値がありません。");
                // Code 0 begins a new entity, so the pairs collected so far form one complete
                // record and are written first.
                if (line.Trim() == "0")
                {
                    Flush();
                }

                record.Add((line, value));
            }
            // Writes the last record, which has no following code 0 to trigger it.
            Flush();

            void Flush()
            {
                if (record.Count == 0)
                {
                    return;
                }

                string type = record[0].Value;
                if (type is "POLYLINE" or "INSERT")
                {
                    // Group 5 holds the handle; with no such pair, FirstOrDefault yields a default
                    // tuple whose Value is null.
                    string? handle = record.FirstOrDefault(p => p.Code.Trim() == "5").Value;
                    compoundHandle = handle != null && tags.ContainsKey(handle) ? handle : null;
                    // Appends the tag group only when it is absent, e.g. handle 2A with value 7
                    // gives 1001 AcDbBlockRepETag, 1070 1, 1071 7, 1005 2A.
                    if (compoundHandle != null && !record.Any(p => p.Code.Trim() == "1001" && p.Value == EntityTag))
                    {
                        record.Add(("1001", EntityTag));
                        record.Add(("1070", "1"));
                        record.Add(("1071", tags[handle!].Uid.ToString(CultureInfo.InvariantCulture)));
                        record.Add(("1005", handle!));
                    }

                    if (compoundHandle != null && tags[compoundHandle].Array &&
                        !record.Any(p => p.Code.Trim() == "1001" && p.Value == ArrayTag))
                    {
                        record.Add(("1001", ArrayTag));
                        record.Add(("1070", "1"));
                    }
                }
                else if (type == "SEQEND" && compoundHandle != null)
                {
                    // A group runs from its 1001 pair up to the next 1001 or the record end; e.g.
                    // start 4 and next 1001 at 8 removes four pairs, but only when a 1005 in it
                    // names the owner handle.
                    int start = record.FindIndex(p => p.Code.Trim() == "1001" && p.Value == EntityTag);
                    if (start >= 0)
                    {
                        int end = start + 1;
                        while (end < record.Count && record[end].Code.Trim() != "1001")
                        {
                            end++;
                        }

                        if (record.Skip(start).Take(end - start).Any(p =>
                                p.Code.Trim() == "1005" &&
                                string.Equals(p.Value, compoundHandle, StringComparison.OrdinalIgnoreCase)))
                        {
                            record.RemoveRange(start, end - start);
                        }
                    }

                    // The array group is removed from the SEQEND without any handle check.
                    if (tags[compoundHandle].Array)
                    {
                        int arrayStart = record.FindIndex(p => p.Code.Trim() == "1001" && p.Value == ArrayTag);
                        if (arrayStart >= 0)
                        {
                            int arrayEnd = arrayStart + 1;
                            while (arrayEnd < record.Count && record[arrayEnd].Code.Trim() != "1001")
                            {
                                arrayEnd++;
                            }

                            record.RemoveRange(arrayStart, arrayEnd - arrayStart);
                        }
                    }

                    // Cleared so that a later SEQEND is not linked to this owner.
                    compoundHandle = null;
                }

                foreach ((string code, string value) in record)
                {
                    output2.WriteLine(code);
                    output2.WriteLine(value);
                }

                record.Clear();
            }
        }
        finally
        {
            if (File.Exists(path))
            {
                File.Delete(path);
            }
        }
    }

    /// <summary>
    /// Disposing the writer at method end completes the output before Write reopens the temp file
    /// for reading.
    /// </summary>
    private static void WriteDocument(Stream stream, CadDocument document, bool dynamicBlocks)
    {
        using DxfWriter writer = new(stream, document, false);
        writer.Configuration.WriteDynamicBlockData = dynamicBlocks;
        writer.Configuration.AddHeaderVariable("$DIMSCALE");
        writer.Write();
    }
}

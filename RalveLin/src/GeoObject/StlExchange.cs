/*
 * Converts between faces and STL triangle files in both directions. Writing triangulates each face
 * through Triangles and emits either the 80-byte header followed by 50-byte records, or the text
 * solid/facet/vertex form. Reading loads all bytes and picks the binary or text reader by checking
 * whether the file size matches the triangle count stored at byte 80. It then turns each
 * non-degenerate triangle into a planar face bounded by three lines, connects the faces with a
 * tolerance taken from the model size, and returns one shell, or a solid when that shell is
 * closed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// STL files (ASCII and binary): written from the faces' triangulation, read as a shell of planar triangles
    /// (a solid when the triangles close). ".stlb" is written binary, ".stl" and ".stla" as text; reading tells the
    /// two apart by the content.
    /// </summary>
    internal static class StlExchange
    {
        /// <summary>
        /// Round-trip format with the invariant culture, so text files keep the full double value
        /// and always use '.' as the decimal separator.
        /// </summary>
        private static string Num(double d) => d.ToString("R", CultureInfo.InvariantCulture);

        /// <summary>The triangles of the faces (corners and normal), degenerate ones left out.</summary>
        internal static IEnumerable<(GeoPoint a, GeoPoint b, GeoPoint c, GeoVector n)> Triangles(IEnumerable<Face> faces, double precision)
        {
            foreach (Face face in faces)
            {
                // Only the triangulation's points and its triangle index list are used; faces
                // without a triangulation are skipped.
                face.GetTriangulation(precision, out GeoPoint[] points, out _, out int[] index, out _);
                if (points == null || index == null) continue;
                // The condition i + 2 < Length reads only full triples; an incomplete trailing
                // triple is ignored.
                for (int i = 0; i + 2 < index.Length; i += 3)
                {
                    GeoPoint a = points[index[i]], b = points[index[i + 1]], c = points[index[i + 2]];
                    // The normal comes from the corner order, (b−a)×(c−a), not from the surface,
                    // so it follows the winding of the triangulation; a zero cross product means
                    // collinear or repeated corners.
                    GeoVector n = (b - a) ^ (c - a);
                    if (n.IsNullVector()) continue;
                    yield return (a, b, c, n.Normalized);
                }
            }
        }

        public static void Write(string fileName, string name, IEnumerable<Face> faces, double precision, bool binary)
        {
            // Collected into a list once, so the binary header can hold the count before the
            // records are written.
            var triangles = Triangles(faces, precision).ToList();
            if (binary)
            {
                using (BinaryWriter w = new BinaryWriter(File.Create(fileName)))
                {
                    // The header is zero-padded to 80 bytes and a longer name is cut at 80;
                    // Encoding.ASCII replaces non-ASCII characters of the name with '?'.
                    byte[] header = new byte[80];
                    byte[] text = Encoding.ASCII.GetBytes("binary STL " + name);
                    Array.Copy(text, header, Math.Min(text.Length, 80));
                    w.Write(header);
                    // The record count is a 4-byte unsigned integer, written little-endian by
                    // BinaryWriter as the format expects.
                    w.Write((uint)triangles.Count);
                    foreach (var t in triangles)
                    {
                        // Each record holds the normal and then the three corners as twelve 4-byte
                        // floats, so the doubles lose precision here; with the 2-byte zero
                        // attribute word that makes 50 bytes.
                        foreach (double d in new[] { t.n.x, t.n.y, t.n.z, t.a.x, t.a.y, t.a.z, t.b.x, t.b.y, t.b.z, t.c.x, t.c.y, t.c.z }) w.Write((float)d);
                        w.Write((ushort)0);
                    }
                }
                return;
            }
            // The text form is written as UTF-8 without a byte-order mark.
            using (StreamWriter w = new StreamWriter(fileName, false, new UTF8Encoding(false)))
            {
                w.WriteLine("solid " + name);
                foreach (var t in triangles)
                {
                    w.WriteLine("facet normal " + Num(t.n.x) + " " + Num(t.n.y) + " " + Num(t.n.z));
                    w.WriteLine("outer loop");
                    foreach (GeoPoint p in new[] { t.a, t.b, t.c }) w.WriteLine("vertex " + Num(p.x) + " " + Num(p.y) + " " + Num(p.z));
                    w.WriteLine("endloop");
                    w.WriteLine("endfacet");
                }
                w.WriteLine("endsolid " + name);
            }
        }

        /// <summary>Reads the triangles of an STL file; a closed set of triangles becomes a solid, otherwise a shell.</summary>
        public static GeoObjectList Read(string fileName)
        {
            byte[] bytes = File.ReadAllBytes(fileName);
            // The binary check is by size alone; anything else goes to the text reader, which
            // decodes the bytes as ASCII.
            List<GeoPoint[]> triangles = IsBinary(bytes) ? ReadBinary(bytes) : ReadText(Encoding.ASCII.GetString(bytes));
            if (triangles.Count == 0) throw new InvalidDataException("The STL file contains no triangles.");
            List<Face> faces = new List<Face>();
            foreach (GeoPoint[] t in triangles)
            {
                GeoVector n = (t[1] - t[0]) ^ (t[2] - t[0]);
                // Degenerate triangles are dropped here as well, so there can be fewer faces than
                // triangles.
                if (n.IsNullVector()) continue;
                // Plane with its origin at the first corner, x along the first edge, y = n × edge
                // within the triangle's plane, and normal n from the corner order, so the face
                // orientation follows the winding.
                PlaneSurface plane = new PlaneSurface(t[0], t[1] - t[0], n ^ (t[1] - t[0]), n);
                faces.Add(Face.MakeFace(plane, new ICurve[] { Line.TwoPoints(t[0], t[1]), Line.TwoPoints(t[1], t[2]), Line.TwoPoints(t[2], t[0]) }));
            }
            Face[] all = faces.ToArray();
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            // The extent covers every triangle read, degenerate ones included.
            foreach (GeoPoint[] t in triangles) foreach (GeoPoint p in t) extent.MinMax(p);
            // The tolerance for joining shared edges scales with the model: an extent of size 100
            // gives 1e-5, and the 1e-9 floor covers an extent of zero size.
            Shell.ConnectFaces(all, Math.Max(extent.Size * 1e-7, 1e-9), 0.0);
            Shell shell = Shell.MakeShell(all, false);
            // A closed shell is wrapped into a solid; otherwise the shell itself is returned.
            return new GeoObjectList(shell.IsClosed ? (IGeoObject)Solid.MakeSolid(shell) : shell);
        }

        /// <summary>Binary when the size fits the triangle count in the header (text files may also start with "solid").</summary>
        private static bool IsBinary(byte[] bytes)
        {
            // Fewer than 84 bytes leaves no room for the header and the count, so the text reader
            // is used.
            if (bytes.Length < 84) return false;
            uint count = BitConverter.ToUInt32(bytes, 80);
            // The size must be exactly 84 + 50 per triangle, e.g. 684 bytes for 12 triangles;
            // 64-bit arithmetic keeps a large count from overflowing, and a text file is read as
            // binary only if its size happens to match.
            return 84L + 50L * count == bytes.Length;
        }

        private static List<GeoPoint[]> ReadBinary(byte[] bytes)
        {
            List<GeoPoint[]> res = new List<GeoPoint[]>();
            uint count = BitConverter.ToUInt32(bytes, 80);
            for (int i = 0; i < count; i++)
            {
                // Skips the header and count (84 bytes), the earlier records (50 each) and this
                // record's 12-byte normal, which Read recomputes from the corners.
                int o = 84 + 50 * i + 12;
                GeoPoint[] t = new GeoPoint[3];
                for (int k = 0; k < 3; k++) t[k] = new GeoPoint(BitConverter.ToSingle(bytes, o + 12 * k), BitConverter.ToSingle(bytes, o + 12 * k + 4), BitConverter.ToSingle(bytes, o + 12 * k + 8));
                res.Add(t);
            }
            return res;
        }

        private static List<GeoPoint[]> ReadText(string text)
        {
            List<GeoPoint[]> res = new List<GeoPoint[]>();
            // Splits on '\n' only; the '\r' of Windows line ends is removed later as a separator.
            string[] lines = text.Split('\n');
            if (lines.Length == 0 || !lines[0].TrimStart().StartsWith("solid", StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("The STL file starts neither with \"solid\" nor with a binary header.");
            List<GeoPoint> corners = new List<GeoPoint>();
            for (int l = 0; l < lines.Length; l++)
            {
                string[] words = lines[l].Split(new[] { ' ', '\t', '\r' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0) continue;
                // Keywords are case-insensitive; every vertex line adds a corner, and endfacet
                // closes the triangle from the collected corners.
                switch (words[0].ToLowerInvariant())
                {
                    case "vertex":
                        if (words.Length < 4 || !double.TryParse(words[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double x)
                            || !double.TryParse(words[2], NumberStyles.Float, CultureInfo.InvariantCulture, out double y)
                            || !double.TryParse(words[3], NumberStyles.Float, CultureInfo.InvariantCulture, out double z))
                            throw new InvalidDataException("STL line " + (l + 1) + ": a vertex needs three numbers.");
                        corners.Add(new GeoPoint(x, y, z));
                        break;
                    case "endfacet":
                        // A facet needs exactly three vertex lines; more or fewer is an error that
                        // names the line.
                        if (corners.Count != 3) throw new InvalidDataException("STL line " + (l + 1) + ": a facet needs three vertices.");
                        res.Add(corners.ToArray());
                        corners.Clear();
                        break;
                    // Structural keywords are accepted without checks; the numbers on a facet
                    // normal line are ignored.
                    case "solid": case "facet": case "outer": case "endloop": case "endsolid": break;
                    // Any other first word fails, so a text file with other keywords is rejected
                    // as a whole.
                    default: throw new InvalidDataException("STL line " + (l + 1) + ": unknown keyword \"" + words[0] + "\".");
                }
            }
            return res;
        }
    }
}

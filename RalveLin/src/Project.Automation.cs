/*
 * Writes a project to a staged file in one of several exchange formats and returns notes about
 * what each format drops. The native and CAD formats go to their own writers. STL and OBJ are
 * built here from the faces gathered by OutputFaces: every visible face in the active model,
 * including faces inside shells, solids and blocks, together with its resolved colour.
 * OutputPrecision derives the tessellation tolerance from the model extent.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class Project
    {
        /// <summary>
        /// Writes this project (a detached copy of a drawing, e.g. in the file worker) to <paramref name="stagedPath"/> in
        /// <paramref name="format"/>: "jdc", "jdc.json" (the program's own formats), "dwg", "dxf", "jww", "p21", "sfc"
        /// (SXF), "step", "svg", "stl" and "obj" (tessellated faces; the OBJ materials go to the ".mtl" file beside the
        /// staged file). <paramref name="finalPath"/> is where the file will end up (its name is written into the formats
        /// that keep one), <paramref name="background"/> the background the drawing is shown on (objects in the
        /// foreground colour get its contrast colour). Returns notes about what the format left out.
        /// </summary>
        public string[] WriteDetachedFileOutput(string stagedPath, string format, string finalPath, Color background)
        {
            if (string.IsNullOrEmpty(stagedPath)) throw new ArgumentNullException(nameof(stagedPath));
            // finalPath may be null, in which case the name comes from the staged file.
            string name = System.IO.Path.GetFileNameWithoutExtension(finalPath ?? stagedPath);
            // GetFileNameWithoutExtension turns "plan.jdc.json" into "plan.jdc", so the inner
            // ".jdc" is cut too, leaving "plan".
            if (name.EndsWith(".jdc", StringComparison.OrdinalIgnoreCase)) name = name.Substring(0, name.Length - 4);
            List<string> notes = new List<string>();
            switch (format)
            {
                case "jdc":
                case "jdc.json":
                    {
                        string json = JsonSerialize.ToString(this);
                        // "jdc" goes through Compress (GZip), while "jdc.json" is written as plain
                        // UTF-8 text.
                        File.WriteAllBytes(stagedPath, format == "jdc.json" ? Encoding.UTF8.GetBytes(json) : Compress(json));
                        break;
                    }
                case "dwg":
                case "dxf":
                case "jww":
                    // A false return from the writer becomes an IOException, so callers see a
                    // single failure path.
                    if (!Actions.ExportDrawingOperations.Write(this, stagedPath, format, null, background)) throw new IOException("The drawing could not be written as " + format + ".");
                    if (format == "jww") notes.Add("JWW holds 2D geometry: solids and surfaces are left out.");
                    break;
                case "p21":
                case "sfc":
                    Sxf.SxfProjectExporter.Write(stagedPath, this);
                    notes.Add("SXF holds 2D drawing elements: solids and surfaces are left out.");
                    break;
                case "step":
                    new ExportStep().WriteToFile(stagedPath, this);
                    notes.Add("STEP holds the solids, shells and faces; 2D drawing elements are left out.");
                    break;
                case "svg":
                    {
                        // SVG holds planar 2D elements; solids, shells and faces are left out
                        IGeoObject[] drawing = GetActiveModel().Where(go => !(go is Solid || go is Shell || go is Face)).ToArray();
                        // This note appears only if the filter actually removed something.
                        if (drawing.Length < GetActiveModel().Count) notes.Add("SVG holds 2D drawing elements: solids and surfaces are left out.");
                        SvgCadExchange.Write(stagedPath, new GeoObjectList(drawing), GeoPoint.Origin);
                        notes.Add("SVG holds the 2D view from the top.");
                    }
                    break;
                case "stl":
                    WriteStl(stagedPath, name);
                    break;
                case "obj":
                    // The material file takes the staged name with ".mtl", so "x.tmp" gets "x.mtl"
                    // beside it.
                    WriteObj(stagedPath, System.IO.Path.ChangeExtension(stagedPath, ".mtl"), name, background);
                    break;
                default:
                    // The switch matches exactly, so "DXF" or ".dxf" ends up here.
                    throw new NotSupportedException("Unsupported output format: " + format);
            }
            return notes.ToArray();
        }

        /// <summary>The faces of the active model (in solids, shells and blocks) with the colour they are shown in.</summary>
        private IEnumerable<(Face face, ColorDef color)> OutputFaces()
        {
            // Collect recurses through children. A face takes its own colour first, then the
            // colour of its shell or solid, and LayerAttributeResolver settles the result.
            IEnumerable<(Face, ColorDef)> Collect(IGeoObject go)
            {
                switch (go)
                {
                    case Face face: yield return (face, LayerAttributeResolver.ResolveColor(face, face is IColorDef c ? c.ColorDef : null)); break;
                    case Shell shell: foreach (Face f in shell.Faces) yield return (f, LayerAttributeResolver.ResolveColor(f, (f as IColorDef)?.ColorDef ?? (shell as IColorDef)?.ColorDef)); break;
                    case Solid solid: foreach (Face f in solid.Faces) yield return (f, LayerAttributeResolver.ResolveColor(f, (f as IColorDef)?.ColorDef ?? solid.ColorDef)); break;
                    default:
                        // Blocks, block references and other objects with children are searched
                        // through those children. Any other object yields nothing.
                        if (go is BlockRef || go is Block || go.HasChildren())
                        {
                            for (int i = 0; i < go.NumChildren; i++) foreach (var fc in Collect(go.Child(i))) yield return fc;
                        }
                        break;
                }
            }
            Model model = GetActiveModel();
            if (model == null) yield break;
            foreach (IGeoObject go in model)
            {
                // Visibility is checked only on top-level objects, not on the children Collect
                // walks into.
                if (!go.IsVisible) continue;
                foreach (var fc in Collect(go)) yield return fc;
            }
        }

        private double OutputPrecision()
        {
            BoundingCube extent = GetActiveModel()?.Extent ?? BoundingCube.EmptyBoundingCube;
            // An extent Size of 500 gives 0.5. A tiny model is held at eps·10 (1e-5 with the
            // default eps), and an empty one gets 0.01.
            return extent.IsEmpty ? 0.01 : Math.Max(extent.Size * 1e-3, Precision.eps * 10);
        }

        /// <summary>
        /// "R" round-trips the double, and the invariant culture keeps the decimal point a dot
        /// whatever the locale.
        /// </summary>
        private static string Num(double d) => d.ToString("R", CultureInfo.InvariantCulture);

        /// <summary>STL of the tessellated faces (binary for ".stlb").</summary>
        private void WriteStl(string fileName, string name)
        {
            // Binary output depends on the name passed in, here the staged path.
            StlExchange.Write(fileName, name, OutputFaces().Select(fc => fc.face), OutputPrecision(), fileName.EndsWith(".stlb", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>OBJ of the tessellated faces, one material per colour (written to <paramref name="materialFile"/>).</summary>
        private void WriteObj(string fileName, string materialFile, string name, Color background)
        {
            double precision = OutputPrecision();
            // Faces in the foreground colour, or with no colour, are written in the contrast
            // colour of the background.
            Color foreground = PaintTo3D.GetContrastAvoidColor(background);
            Dictionary<int, string> materials = new Dictionary<int, string>();
            using (StreamWriter w = new StreamWriter(fileName, false, new UTF8Encoding(false)))
            {
                w.WriteLine("# " + name);
                w.WriteLine("mtllib " + System.IO.Path.GetFileName(materialFile));
                w.WriteLine("o " + name);
                // OBJ indices start at 1 and count across the whole file. If the first face has 4
                // points, the second face's vertices start at 5.
                int vertexBase = 1;
                foreach (var (face, colorDef) in OutputFaces())
                {
                    face.GetTriangulation(precision, out GeoPoint[] points, out _, out int[] index, out _);
                    // Faces that yield no triangulation are skipped and emit no material line.
                    if (points == null || index == null || index.Length < 3) continue;
                    Color color = colorDef == null || colorDef.IsCadForegroundColor ? foreground : colorDef.Color;
                    // A material is keyed by its ARGB value and named in order of first use: m0,
                    // m1 and so on.
                    if (!materials.TryGetValue(color.ToArgb(), out string material)) materials.Add(color.ToArgb(), material = "m" + materials.Count);
                    w.WriteLine("usemtl " + material);
                    foreach (GeoPoint p in points) w.WriteLine("v " + Num(p.x) + " " + Num(p.y) + " " + Num(p.z));
                    // The condition i + 2 < index.Length drops a trailing incomplete triple.
                    for (int i = 0; i + 2 < index.Length; i += 3)
                        w.WriteLine("f " + (vertexBase + index[i]) + " " + (vertexBase + index[i + 1]) + " " + (vertexBase + index[i + 2]));
                    vertexBase += points.Length;
                }
            }
            // Written after the OBJ is closed, so it holds only the colours that faces used.
            using (StreamWriter m = new StreamWriter(materialFile, false, new UTF8Encoding(false)))
            {
                foreach (KeyValuePair<int, string> e in materials)
                {
                    Color c = Color.FromArgb(e.Key);
                    m.WriteLine("newmtl " + e.Value);
                    // Kd scales each channel into 0..1 (255 gives 1), and d carries alpha as
                    // opacity.
                    m.WriteLine("Kd " + Num(c.R / 255.0) + " " + Num(c.G / 255.0) + " " + Num(c.B / 255.0));
                    m.WriteLine("d " + Num(c.A / 255.0));
                }
            }
        }
    }
}

/*
 * Reads ACIS text SAT data into exact B-rep objects, either closed solids or open sheet shells,
 * with no tessellation. SatDocument.Read and SatLexer turn the text into a header and a sorted
 * table of numbered token records. ReadDocument then resets per-document state, numbers every
 * inline spline subtype, and walks each body down its lump, shell, face, loop, coedge, edge and
 * vertex chains. Surface and curve records go to per-type builders that scale them to millimetres
 * and apply the current body's transform. Edges and vertices are cached per body so that partner
 * coedges share one edge, and faces are then stitched and strictly validated. Any malformed or
 * unsupported input raises an InvalidDataException that names the failing record where one is
 * known.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

using RalveLin.GeoObject;
using Path = System.IO.Path;

namespace RalveLin
{
    /// <summary>
    /// Imports ACIS SAT B-rep data into RalveLin's exact STEP-capable B-rep
    /// representation, as closed solids or as sheet shells. No tessellation or
    /// geometry fitting is performed.
    /// </summary>
    public sealed class ImportSat
    {
        public int VersionCode { get; private set; }
        public int ParsedRecordCount { get; private set; }
        public int ImportedBodyCount { get; private set; }
        /// <summary>
        /// Holds the header's model-unit scale as read. It is reported even when
        /// preserveModelCoordinates keeps coordinates unscaled; AppliedCoordinateScale shows the
        /// factor actually used, which is 1 in that case.
        /// </summary>
        public double ModelUnitInMillimeters { get; private set; }
        public double AppliedCoordinateScale { get; private set; }
        public string ProductId { get; private set; }
        public string ProductVersion { get; private set; }

        /// <summary>
        /// Set at the start of ReadDocument and read by Cursor, PrecisionValue, CoordinateScale and
        /// the version checks. None of the build methods work before it is assigned.
        /// </summary>
        private SatDocument document;
        /// <summary>
        /// Keyed by vertex record index. Positions are stored after the body transform has been
        /// applied, which is why the cache is cleared whenever a new body starts.
        /// </summary>
        private readonly Dictionary<int, Vertex> vertices = new Dictionary<int, Vertex>();
        /// <summary>
        /// Keyed by edge record index, so both coedges of a partner pair receive the same
        /// descriptor and curve object. The trace output in BuildShell also lists this map.
        /// </summary>
        private readonly Dictionary<int, StepEdgeDescriptor> edges = new Dictionary<int, StepEdgeDescriptor>();
        /// <summary>
        /// Ordered list of inline subtype definitions. A SAT "ref n" token resolves to the entry at
        /// position n, so the order in which entries are added is significant.
        /// </summary>
        private readonly List<SubtypeEntry> subtypeEntries = new List<SubtypeEntry>();
        /// <summary>
        /// Maps a packed record/token location to its entry. RegisterSubtype uses it to reject
        /// duplicates, and CacheSubtypeValue uses it to store a value parsed during a direct build.
        /// </summary>
        private readonly Dictionary<long, SubtypeEntry> subtypeLocations = new Dictionary<long, SubtypeEntry>();
        private bool preserveModelCoordinates;
        /// <summary>
        /// Per-body transform state, set by BuildBody or BuildSheetBody before any geometry of that
        /// body is built. TransformPoint and both ApplyBodyTransform overloads read it, and the
        /// flag lets them skip the identity case.
        /// </summary>
        private ModOp activeBodyTransform = ModOp.Identity;
        private bool hasActiveBodyTransform;

        /// <summary>
        /// Imports a file on disk as closed solids, with coordinates scaled to millimetres. The
        /// result objects are named after the file name without its extension.
        /// </summary>
        public GeoObjectList Read(string fileName)
        {
            // A whitespace-only name is rejected here with ArgumentNullException, the same as a
            // null one.
            if (string.IsNullOrWhiteSpace(fileName)) throw new ArgumentNullException(nameof(fileName));
            if (!File.Exists(fileName)) throw new FileNotFoundException("SAT file was not found.", fileName);
            return ReadDocument(SatDocument.Read(fileName), Path.GetFileNameWithoutExtension(fileName), false, false);
        }

        /// <summary>
        /// Imports SAT text held in memory. When baseName is blank the objects are named "SAT".
        /// allowOpenShells switches to sheet-body import, and preserveModelCoordinates keeps the
        /// file's own units instead of scaling them.
        /// </summary>
        public GeoObjectList ReadText(string satText, string baseName, bool allowOpenShells = false,
            bool preserveModelCoordinates = false)
        {
            if (string.IsNullOrWhiteSpace(satText)) throw new ArgumentNullException(nameof(satText));
            // The entire document is parsed into records before any geometry is built, so the
            // reader is disposed before the body import starts.
            using (var reader = new StringReader(satText))
            {
                return ReadDocument(SatDocument.Read(reader),
                    string.IsNullOrWhiteSpace(baseName) ? "SAT" : baseName,
                    allowOpenShells, preserveModelCoordinates);
            }
        }

        /// <summary>
        /// Shared import path for both entry points. It copies the header facts into the public
        /// properties, clears the caches, builds the subtype table, and then builds each body in
        /// record-index order. Each resulting solid or shell is named and added to one list.
        /// </summary>
        private GeoObjectList ReadDocument(SatDocument parsedDocument, string baseName,
            bool allowOpenShells, bool preserveModelCoordinates)
        {
            document = parsedDocument ?? throw new ArgumentNullException(nameof(parsedDocument));
            // This must be stored before CoordinateScale is read on the following lines, because
            // that property depends on the flag.
            this.preserveModelCoordinates = preserveModelCoordinates;
            VersionCode = document.Header.VersionCode;
            ParsedRecordCount = document.Records.Count;
            ModelUnitInMillimeters = document.Header.Scale;
            AppliedCoordinateScale = CoordinateScale;
            ProductId = document.Header.ProductId;
            ProductVersion = document.Header.ProductVersion;
            ImportedBodyCount = 0;
            vertices.Clear();
            edges.Clear();
            // Must run before any body is built, because spline and intcurve "ref" tokens resolve
            // through the table it fills, whichever body they occur in.
            PrepareSubtypeTable();

            GeoObjectList result = new GeoObjectList();
            // Only records named exactly "body" are taken. Sorting by index fixes the body numbers
            // used in the generated names.
            List<SatRecord> bodies = document.Records.Values
                .Where(record => record.Name == "body")
                .OrderBy(record => record.Index)
                .ToList();
            if (bodies.Count == 0) throw Error(null, "The SAT file contains no body record.");
            // The body count in the header is checked only up to version 7.0.
            if (document.Header.VersionCode <= 700 && document.Header.BodyCount > 0
                && bodies.Count != document.Header.BodyCount)
            {
                throw Error(null, "The SAT header declares " +
                    document.Header.BodyCount.ToString(CultureInfo.InvariantCulture) + " bodies, but " +
                    bodies.Count.ToString(CultureInfo.InvariantCulture) + " were found.");
            }

            for (int bodyIndex = 0; bodyIndex < bodies.Count; ++bodyIndex)
            {
                // A sheet import yields one shell per SAT shell. A solid import yields one solid
                // per lump, so a single body can yield several objects.
                List<IGeoObject> imported = allowOpenShells
                    ? BuildSheetBody(bodies[bodyIndex]).Cast<IGeoObject>().ToList()
                    : BuildBody(bodies[bodyIndex]).Cast<IGeoObject>().ToList();
                for (int objectIndex = 0; objectIndex < imported.Count; ++objectIndex)
                {
                    IGeoObject geoObject = imported[objectIndex];
                    // The plain base name is used only for a single body that yields a single
                    // object. Otherwise the name has suffixes: for example, the first object of
                    // the second body of "part" becomes "part_2_1".
                    string name = bodies.Count == 1 && imported.Count == 1
                        ? baseName
                        : baseName + "_" + (bodyIndex + 1).ToString(CultureInfo.InvariantCulture) + "_" +
                          (objectIndex + 1).ToString(CultureInfo.InvariantCulture);
                    // Only Solid and Shell carry a name. Both builders return only these two
                    // types.
                    if (geoObject is Solid solid) solid.Name = name;
                    else if (geoObject is Shell shell) shell.Name = name;
                    result.Add(geoObject);
                }
                // Counts bodies, not objects, so a body that yields three solids adds one here.
                ++ImportedBodyCount;
            }
            if (result.Count == 0)
                throw Error(null, allowOpenShells
                    ? "No sheet body could be created from the SAT data."
                    : "No closed solid could be created from the SAT data.");
            return result;
        }

        /// <summary>
        /// Builds one Solid per lump of the body. Each lump's shell chain must be closed and
        /// single-sided; the first shell becomes the outer boundary. Any failure throws, so a body
        /// never returns partially.
        /// </summary>
        private List<Solid> BuildBody(SatRecord bodyRecord)
        {
            // Body fields are read in their file order: first lump, wire, and transform. The
            // cursor has already skipped the attribute and version-dependent prefix.
            SatCursor cursor = Cursor(bodyRecord, SatRecordKind.Topology);
            int firstLump = cursor.ReadReference("first lump");
            int wire = cursor.ReadReference("wire");
            int transform = cursor.ReadReference("transform");
            if (firstLump < 0)
            {
                if (wire >= 0) throw Error(bodyRecord, "Wire-only SAT bodies are not supported.");
                throw Error(bodyRecord, "The body has no lump.");
            }

            // Vertex and edge caches are per body, because each body has its own transform and
            // already-transformed positions must not leak into another body.
            vertices.Clear();
            edges.Clear();
            // The transform is built before any vertex or surface of this body, because every
            // builder applies the active transform as it creates its geometry.
            hasActiveBodyTransform = transform >= 0;
            activeBodyTransform = hasActiveBodyTransform ? BuildTransform(transform) : ModOp.Identity;

            var solids = new List<Solid>();
            HashSet<int> lumpReferences = new HashSet<int>();
            // Lump, shell, face and loop chains are followed through "next" links. A visited set
            // turns a cyclic file into an error instead of an endless loop.
            for (int reference = firstLump; reference >= 0;)
            {
                if (!lumpReferences.Add(reference)) throw Error(bodyRecord, "The lump chain contains a cycle.");
                SatRecord lumpRecord = Record(reference, "lump", bodyRecord);
                SatCursor lumpCursor = Cursor(lumpRecord, SatRecordKind.Topology);
                int next = lumpCursor.ReadReference("next lump");
                int firstShell = lumpCursor.ReadReference("first shell");
                int owner = lumpCursor.ReadReference("owner body");
                // An owner of -1, meaning a null reference, is accepted. Only a non-null owner
                // that names a different body is rejected.
                if (owner >= 0 && owner != bodyRecord.Index) throw Error(lumpRecord, "The lump owner does not match its body.");
                if (firstShell < 0) throw Error(lumpRecord, "The lump contains no shell.");
                // Closed shells are required here, and double-sided faces are refused.
                List<Shell> shells = BuildShellChain(firstShell, lumpRecord.Index, true, false);
                if (shells.Count == 0) throw Error(lumpRecord, "The lump contains no usable shell.");
                // The first shell is the outer one and any others are passed as inner voids.
                Solid solid = shells.Count == 1
                    ? Solid.MakeSolid(shells[0])
                    : Solid.MakeSolid(shells[0], shells.Skip(1).ToArray());
                if (solid == null) throw Error(lumpRecord, "The closed shells could not be assigned to a solid.");
                solids.Add(solid);
                reference = next;
            }
            return solids;
        }

        /// <summary>
        /// Sheet-body counterpart of BuildBody. It reads the body and lump records in the same way
        /// but returns shells directly, allows open coedges and double-sided faces, and skips the
        /// closure and strict validation checks in BuildShell.
        /// </summary>
        private List<Shell> BuildSheetBody(SatRecord bodyRecord)
        {
            SatCursor cursor = Cursor(bodyRecord, SatRecordKind.Topology);
            int firstLump = cursor.ReadReference("first lump");
            int wire = cursor.ReadReference("wire");
            int transform = cursor.ReadReference("transform");
            if (firstLump < 0)
            {
                if (wire >= 0) throw Error(bodyRecord, "Wire-only SAT bodies are not supported.");
                throw Error(bodyRecord, "The body has no lump.");
            }

            vertices.Clear();
            edges.Clear();
            hasActiveBodyTransform = transform >= 0;
            activeBodyTransform = hasActiveBodyTransform ? BuildTransform(transform) : ModOp.Identity;

            List<Shell> shells = new List<Shell>();
            HashSet<int> lumpReferences = new HashSet<int>();
            for (int reference = firstLump; reference >= 0;)
            {
                if (!lumpReferences.Add(reference)) throw Error(bodyRecord, "The lump chain contains a cycle.");
                SatRecord lumpRecord = Record(reference, "lump", bodyRecord);
                SatCursor lumpCursor = Cursor(lumpRecord, SatRecordKind.Topology);
                int next = lumpCursor.ReadReference("next lump");
                int firstShell = lumpCursor.ReadReference("first shell");
                int owner = lumpCursor.ReadReference("owner body");
                if (owner >= 0 && owner != bodyRecord.Index)
                    throw Error(lumpRecord, "The lump owner does not match its body.");
                if (firstShell < 0) throw Error(lumpRecord, "The lump contains no shell.");

                // Sheet bodies may contain double-sided faces and open shells.
                shells.AddRange(BuildShellChain(firstShell, lumpRecord.Index, false, true));
                reference = next;
            }
            return shells;
        }

        /// <summary>
        /// Follows one lump's shell chain and builds each shell. Each shell must have at least one
        /// face, no subshell, no shell wire, and an owner matching the lump when one is given.
        /// </summary>
        private List<Shell> BuildShellChain(int firstShell, int ownerLump, bool requireClosed,
            bool allowDoubleSided)
        {
            List<Shell> shells = new List<Shell>();
            HashSet<int> shellReferences = new HashSet<int>();
            for (int reference = firstShell; reference >= 0;)
            {
                // The record is looked up only to give the error message its context. Record
                // itself throws first if the reference does not exist.
                if (!shellReferences.Add(reference)) throw Error(Record(reference), "The shell chain contains a cycle.");
                SatRecord shellRecord = Record(reference, "shell");
                SatCursor cursor = Cursor(shellRecord, SatRecordKind.Topology);
                int next = cursor.ReadReference("next shell");
                int subshell = cursor.ReadReference("subshell");
                int firstFace = cursor.ReadReference("first face");
                // The shell wire field exists only after version 1.7.
                int wire = document.Header.VersionCode > 170 ? cursor.ReadReference("wire") : -1;
                int owner = cursor.ReadReference("owner lump");
                if (subshell >= 0) throw Error(shellRecord, "Subshell topology is not supported.");
                if (wire >= 0) throw Error(shellRecord, "Shell wire topology is not supported.");
                if (owner >= 0 && owner != ownerLump) throw Error(shellRecord, "The shell owner does not match its lump.");
                if (firstFace < 0) throw Error(shellRecord, "The shell contains no face.");
                shells.Add(BuildShell(shellRecord, firstFace, requireClosed, allowDoubleSided));
                reference = next;
            }
            return shells;
        }

        /// <summary>
        /// Builds every face in the shell's face chain from its surface and its coedge loops,
        /// stitches the faces into one shell, and for solids enforces closure and strict
        /// validation. The edge cache is shared across all shells of the body, so edges already
        /// built are reused.
        /// </summary>
        private Shell BuildShell(SatRecord shellRecord, int firstFace, bool requireClosed,
            bool allowDoubleSided)
        {
            List<Face> faces = new List<Face>();
            HashSet<int> faceReferences = new HashSet<int>();
            for (int reference = firstFace; reference >= 0;)
            {
                if (!faceReferences.Add(reference)) throw Error(shellRecord, "The face chain contains a cycle.");
                SatRecord faceRecord = Record(reference, "face", shellRecord);
                SatCursor cursor = Cursor(faceRecord, SatRecordKind.Topology);
                int next = cursor.ReadReference("next face");
                int firstLoop = cursor.ReadReference("first loop");
                int owner = cursor.ReadReference("owner shell");
                // The face subtype reference is read only so that the cursor reaches the surface
                // field; its value is not checked.
                int faceSubtype = cursor.ReadReference("face subtype");
                int surface = cursor.ReadReference("surface");
                string sense = cursor.ReadToken("face sense");
                string sides = cursor.ReadToken("face sides");
                if (owner >= 0 && owner != shellRecord.Index) throw Error(faceRecord, "The face owner does not match its shell.");
                if (firstLoop < 0) throw Error(faceRecord, "Faces without loops are not supported.");
                if (surface < 0) throw Error(faceRecord, "The face has no underlying surface.");
                // The face sense decides whether the face normal follows the surface normal; it is
                // passed on as the forward flag below.
                if (sense != "forward" && sense != "reversed") throw Error(faceRecord, "Unknown face sense '" + sense + "'.");
                if (sides != "single" && !(allowDoubleSided && sides == "double"))
                    throw Error(faceRecord, "Double-sided SAT faces are not supported for closed solids.");

                ISurface geometry = BuildSurface(surface);
                // Open coedges are allowed only when closed shells are not required, i.e. for
                // sheet bodies.
                var loops = BuildFaceLoops(faceRecord, firstLoop, !requireClosed);
                // One SAT face can give more than one RalveLin face, so all of the returned faces
                // are added. A null or empty result is treated as a construction failure.
                Face[] constructedFaces = Face.MakeFacesFromStepAdvancedFace(geometry, loops,
                    sense == "forward", PrecisionValue);
                if (constructedFaces == null || constructedFaces.Length == 0)
                    throw Error(faceRecord, "The face could not be constructed from its exact boundaries.");
                faces.AddRange(constructedFaces);
                reference = next;
            }
            if (faces.Count == 0) throw Error(shellRecord, "The shell contains no constructed faces.");
            // Diagnostic output is enabled only when the environment variable equals "1". It lists
            // every cached edge of the current body, not only the edges of this shell.
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SAT_IMPORT") == "1")
            {
                foreach (var pair in edges.OrderBy(pair => pair.Key))
                {
                    Console.Error.WriteLine("[SAT edge] record=$" + pair.Key.ToString(CultureInfo.InvariantCulture)
                        + " created=" + pair.Value.createdEdges.Count.ToString(CultureInfo.InvariantCulture));
                    foreach (var createdEdge in pair.Value.createdEdges)
                    {
                        Console.Error.WriteLine("  " + createdEdge.Curve3D?.GetType().Name + " "
                            + createdEdge.Curve3D?.StartPoint + " -> " + createdEdge.Curve3D?.EndPoint
                            + " primary=" + (createdEdge.PrimaryFace != null).ToString()
                            + " secondary=" + (createdEdge.SecondaryFace != null).ToString());
                    }
                }
            }
            // Connection is first by precision. Any edges still open are then merged only when
            // their curves coincide along their length.
            Shell.ConnectFaces(faces.ToArray(), PrecisionValue, 0d);
            ConnectCoincidentOpenEdges(faces.ToArray());
            Shell shell = Shell.MakeShell(faces.ToArray(), false);
            // A sheet shell is returned here with whatever open edges remain after stitching.
            if (!requireClosed) return shell;
            // A shell that is still open gets one more connect pass before failing, because the
            // first pass can leave pairs that connect only after earlier merges.
            Edge[] openEdges = GetOpenNonPoleEdges(shell);
            if (openEdges.Length != 0)
            {
                Shell.ConnectFaces(faces.ToArray(), PrecisionValue, 0d);
                ConnectCoincidentOpenEdges(faces.ToArray());
                shell = Shell.MakeShell(faces.ToArray(), false);
                openEdges = GetOpenNonPoleEdges(shell);
            }
            int openEdgeCount = openEdges.Length;
            if (openEdgeCount != 0)
            {
                // Lists each open edge's curve type and endpoints in the message, so the gap can
                // be located. Edges without a curve are printed as "pole".
                string openEdgeEndpoints = string.Join(", ", openEdges.Select(edge =>
                    edge.Curve3D != null
                        ? edge.Curve3D.GetType().Name + "[" + edge.Curve3D.StartPoint + " -> " +
                          edge.Curve3D.EndPoint + "]"
                        : "pole"));
                throw Error(shellRecord, "The imported shell has " +
                    openEdgeCount.ToString(CultureInfo.InvariantCulture) +
                    " open non-pole edges; no tolerance-based repair was applied. Edges: " +
                    openEdgeEndpoints);
            }
            if (!shell.IsClosed) throw Error(shellRecord, "The imported shell is not closed.");
            // A failed strict check is retried once after moving pcurve endpoints onto their
            // vertices. When nothing changed the first error stands.
            if (!BRepDiagnostics.ValidateShellStrict(shell, PrecisionValue, out string validationError))
            {
                // Retry once after synchronizing the pcurve endpoints with their vertices.
                int endpointSynchronized = BRepFaceLoopValidator.SynchronizePCurveEndpointsFromVertices(
                    shell.Faces, PrecisionValue);
                // Zero synchronized endpoints means the retry could not change anything, so the
                // original validation message is thrown without validating again.
                if (endpointSynchronized == 0 ||
                    !BRepDiagnostics.ValidateShellStrict(shell, PrecisionValue, out validationError))
                    throw Error(shellRecord, "Strict BRep validation failed: " + validationError);
            }
            return shell;
        }

        /// <summary>
        /// Repeats until a pass merges nothing, restarting after each merge because ReplaceEdge
        /// changes the open-edge set.
        /// </summary>
        private void ConnectCoincidentOpenEdges(Face[] faces)
        {
            // Membership is tested against this set, so only faces of the current shell count as
            // owners. An edge whose other face lies outside it still counts as a candidate.
            var faceSet = new HashSet<Face>(faces);
            Edge[] openEdges;
            bool progress;
            do
            {
                openEdges = GetOpenNonPoleEdges(faces);
                progress = false;
                // Each pass ends at the first successful merge, because the open-edge array goes
                // stale once an edge is replaced. A full pass with no merge ends the loop.
                for (int first = 0; first < openEdges.Length && !progress; ++first)
                {
                    Edge firstEdge = openEdges[first];
                    Face firstFace = GetOnlyShellFace(firstEdge, faceSet);
                    if (firstFace == null) continue;
                    for (int second = first + 1; second < openEdges.Length; ++second)
                    {
                        Edge secondEdge = openEdges[second];
                        Face secondFace = GetOnlyShellFace(secondEdge, faceSet);
                        // Two edges on the same face are never merged, even when their curves
                        // coincide.
                        if (secondFace == null || ReferenceEquals(secondFace, firstFace)) continue;
                        if (!OpenEdgeCurvesCoincide(firstEdge, secondEdge, PrecisionValue)) continue;
                        // The second edge is replaced by the first on its face. If ReplaceEdge
                        // refuses, the search simply moves on to the next candidate pair.
                        if (!secondFace.ReplaceEdge(secondEdge, firstEdge, PrecisionValue)) continue;
                        progress = true;
                        break;
                    }
                }
            } while (progress);
        }

        /// <summary>
        /// Returns the face only when exactly one of the edge's faces lies in this shell. Edges on
        /// zero or two faces are not merge candidates.
        /// </summary>
        private static Face GetOnlyShellFace(Edge edge, HashSet<Face> faceSet)
        {
            Face primary = edge.PrimaryFace != null && faceSet.Contains(edge.PrimaryFace) ? edge.PrimaryFace : null;
            Face secondary = edge.SecondaryFace != null && faceSet.Contains(edge.SecondaryFace)
                ? edge.SecondaryFace : null;
            // Both null means neither face is in the shell, and both non-null means the edge is
            // already shared, so either way it is not a candidate.
            if ((primary == null) == (secondary == null)) return null;
            return primary ?? secondary;
        }

        /// <summary>
        /// Endpoints are matched in whichever direction is closer. Nine samples then check both
        /// point-to-point and point-to-curve distance. An evaluation exception counts as no match.
        /// </summary>
        private static bool OpenEdgeCurvesCoincide(Edge first, Edge second, double tolerance)
        {
            if (first?.Curve3D == null || second?.Curve3D == null) return false;
            // The | operator gives the distance between two points. For example, if the first edge
            // runs from A to B and the second from B to A, forward is about |AB| while reversed is
            // near zero, so the second curve is sampled backwards.
            double forward = System.Math.Max(first.Curve3D.StartPoint | second.Curve3D.StartPoint,
                first.Curve3D.EndPoint | second.Curve3D.EndPoint);
            double reversed = System.Math.Max(first.Curve3D.StartPoint | second.Curve3D.EndPoint,
                first.Curve3D.EndPoint | second.Curve3D.StartPoint);
            bool reverse = reversed < forward;
            double endpointDistance = System.Math.Min(forward, reversed);
            if (endpointDistance > tolerance) return false;
            // The curves are sampled at the same nine normalized parameters. When the order is
            // reversed the second curve is sampled at 1 − t, so the samples pair up end to end.
            double[] samples = new double[] { 0d, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1d };
            try
            {
                for (int i = 0; i < samples.Length; ++i)
                {
                    double otherSample = reverse ? 1d - samples[i] : samples[i];
                    GeoPoint p = first.Curve3D.PointAt(samples[i]);
                    GeoPoint q = second.Curve3D.PointAt(otherSample);
                    if ((p | q) > tolerance) return false;
                    // Point-to-curve distances are checked as well as paired points, so curves
                    // with different parametrizations that still overlap pass. Paired points that
                    // diverge are rejected by the check above.
                    if (first.Curve3D.DistanceTo(q) > tolerance || second.Curve3D.DistanceTo(p) > tolerance)
                        return false;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        private static Edge[] GetOpenNonPoleEdges(Shell shell) => GetOpenNonPoleEdges(shell.Faces);

        /// <summary>
        /// An edge is open when either face is missing or outside the set. Pole edges (no 3D curve)
        /// are excluded.
        /// </summary>
        private static Edge[] GetOpenNonPoleEdges(Face[] faces)
        {
            // Edges are gathered into a set, so an edge used by two faces of the shell is counted
            // once.
            HashSet<Face> shellFaces = new HashSet<Face>(faces);
            HashSet<Edge> allEdges = new HashSet<Edge>();
            foreach (Face face in shellFaces) allEdges.UnionWith(face.AllEdges);
            // Edges are returned in hash-set order. ConnectCoincidentOpenEdges therefore tries
            // pairs in that order, and the order decides which edge survives a merge.
            return allEdges.Where(edge =>
                edge.Curve3D != null &&
                (edge.PrimaryFace == null || edge.SecondaryFace == null ||
                 !shellFaces.Contains(edge.PrimaryFace) || !shellFaces.Contains(edge.SecondaryFace))).ToArray();
        }

        /// <summary>
        /// Builds every loop of a face in chain order, each as a list of oriented edge descriptors.
        /// The loop order from the file is kept and passed on as is to the face constructor.
        /// </summary>
        private List<List<StepEdgeDescriptor>> BuildFaceLoops(SatRecord faceRecord, int firstLoop,
            bool allowOpenCoedges)
        {
            var loops = new List<List<StepEdgeDescriptor>>();
            HashSet<int> loopReferences = new HashSet<int>();
            for (int reference = firstLoop; reference >= 0;)
            {
                if (!loopReferences.Add(reference)) throw Error(faceRecord, "The loop chain contains a cycle.");
                SatRecord loopRecord = Record(reference, "loop", faceRecord);
                SatCursor cursor = Cursor(loopRecord, SatRecordKind.Topology);
                int next = cursor.ReadReference("next loop");
                int firstCoedge = cursor.ReadReference("first coedge");
                int owner = cursor.ReadReference("owner face");
                // As elsewhere, a null owner is accepted and only a mismatching non-null owner is
                // rejected.
                if (owner >= 0 && owner != faceRecord.Index) throw Error(loopRecord, "The loop owner does not match its face.");
                if (firstCoedge < 0) throw Error(loopRecord, "Vertex-only loops are not supported.");
                loops.Add(BuildCoedgeLoop(loopRecord, firstCoedge, allowOpenCoedges));
                reference = next;
            }
            if (loops.Count == 0) throw Error(faceRecord, "The face contains no loop.");
            return loops;
        }

        /// <summary>
        /// Walks a coedge ring through its next links and builds one oriented descriptor per
        /// coedge. It checks each previous link, owner and partner relation on the way, and
        /// requires the ring to close back on its first coedge.
        /// </summary>
        private List<StepEdgeDescriptor> BuildCoedgeLoop(SatRecord loopRecord, int firstCoedge,
            bool allowOpenCoedges)
        {
            List<StepEdgeDescriptor> descriptors = new List<StepEdgeDescriptor>();
            HashSet<int> seenCoedges = new HashSet<int>();
            int reference = firstCoedge;
            int expectedPrevious = -1;
            // The loop must return to its first coedge. Reaching any other coedge a second time,
            // or a null next link, is an error.
            while (reference >= 0)
            {
                if (!seenCoedges.Add(reference))
                {
                    if (reference == firstCoedge) break;
                    throw Error(loopRecord, "The coedge loop enters a different cycle.");
                }
                SatRecord coedgeRecord = Record(reference, "coedge", loopRecord);
                SatCursor cursor = Cursor(coedgeRecord, SatRecordKind.Topology);
                int next = cursor.ReadReference("next coedge");
                int previous = cursor.ReadReference("previous coedge");
                int partner = cursor.ReadReference("partner coedge");
                int edgeReference = cursor.ReadReference("edge");
                string sense = cursor.ReadToken("coedge sense");
                int owner = cursor.ReadReference("owner loop");
                // The pcurve field is optional in the record layout. When present it is read but
                // not used, since face parameter curves are not taken from the file.
                if (cursor.HasMore) cursor.ReadReference("pcurve");
                if (owner >= 0 && owner != loopRecord.Index)
                    throw Error(coedgeRecord, "The coedge owner does not match its loop.");
                if (sense != "forward" && sense != "reversed")
                    throw Error(coedgeRecord, "Unknown coedge sense '" + sense + "'.");
                // Each coedge's previous link must name the coedge visited just before it. The
                // first coedge has no predecessor yet, so it is exempt. For example, stepping from
                // $10 to $11 requires $11's previous field to be $10.
                if (expectedPrevious >= 0 && previous != expectedPrevious)
                    throw Error(coedgeRecord, "The coedge previous link is inconsistent.");
                if (partner < 0)
                {
                    // A coedge without a partner is an open or non-manifold edge. It is allowed
                    // only when BuildShell asked for open coedges, which it does only for sheet
                    // bodies.
                    if (!allowOpenCoedges) throw Error(coedgeRecord, "Non-manifold/open coedges are not supported.");
                }
                else
                {
                    SatRecord partnerRecord = Record(partner, "coedge", coedgeRecord);
                    SatCursor partnerCursor = Cursor(partnerRecord, SatRecordKind.Topology);
                    // The partner's next and previous fields are read only so that the cursor
                    // reaches its partner and edge fields, which follow in the same order as in
                    // this coedge.
                    partnerCursor.ReadReference("next coedge");
                    partnerCursor.ReadReference("previous coedge");
                    int partnerMate = partnerCursor.ReadReference("partner coedge");
                    int partnerEdge = partnerCursor.ReadReference("edge");
                    // Partners must point back at each other and share one edge.
                    if (partnerMate != coedgeRecord.Index || partnerEdge != edgeReference)
                        throw Error(coedgeRecord, "The coedge partner relation is inconsistent.");
                }
                // Both coedges of a pair reach the same cached edge descriptor, which lets the
                // face builder see one shared edge.
                StepEdgeDescriptor edge = BuildEdge(edgeReference);
                // Each use wraps the shared cached edge with this coedge's own sense.
                descriptors.Add(new StepEdgeDescriptor(edge, edge.vertex1, edge.vertex2, sense == "forward"));
                expectedPrevious = reference;
                reference = next;
                // Checking for closure here, right after advancing, lets a ring of a single coedge
                // whose next link points to itself end correctly.
                if (reference == firstCoedge) break;
                if (reference < 0) throw Error(coedgeRecord, "The coedge loop is open.");
            }
            if (descriptors.Count == 0) throw Error(loopRecord, "The loop contains no coedge.");
            return descriptors;
        }

        /// <summary>
        /// Returns the cached descriptor for an edge record, or builds it from its two vertices and
        /// its curve. The descriptor is stored with forward orientation; coedges add their own
        /// sense when they wrap it.
        /// </summary>
        private StepEdgeDescriptor BuildEdge(int reference)
        {
            if (edges.TryGetValue(reference, out StepEdgeDescriptor cached)) return cached;
            SatRecord edgeRecord = Record(reference, "edge");
            SatCursor cursor = Cursor(edgeRecord, SatRecordKind.Topology);
            int startVertex = cursor.ReadReference("start vertex");
            // Edge parameters exist only after version 4.0; before that they are NaN and vertex
            // positions are used.
            double startParameter = document.Header.VersionCode > 400 ? cursor.ReadDouble("start parameter") : double.NaN;
            int endVertex = cursor.ReadReference("end vertex");
            double endParameter = document.Header.VersionCode > 400 ? cursor.ReadDouble("end parameter") : double.NaN;
            // The owner coedge is read only to reach the curve field; it is not checked against
            // the caller.
            cursor.ReadReference("owner coedge");
            int curveReference = cursor.ReadReference("curve");
            // The edge sense is passed to the curve builders as the relation between the edge's
            // direction and the stored curve's direction.
            string sense = cursor.ReadToken("edge sense");
            if (sense != "forward" && sense != "reversed") throw Error(edgeRecord, "Unknown edge sense '" + sense + "'.");

            Vertex start = BuildVertex(startVertex);
            Vertex end = BuildVertex(endVertex);
            // An edge without a curve is degenerate and must start and end at one point.
            ICurve curve = curveReference < 0
                ? BuildDegenerateCurve(edgeRecord, start, end)
                : BuildCurve(edgeRecord, curveReference, start, end, startParameter, endParameter, sense == "forward");
            StepEdgeDescriptor descriptor = new StepEdgeDescriptor(curve, start, end, true);
            edges[reference] = descriptor;
            return descriptor;
        }

        /// <summary>
        /// Returns null as the curve of a degenerate edge. The two vertices must either be the same
        /// object or lie within Precision.eps of each other.
        /// </summary>
        private static ICurve BuildDegenerateCurve(SatRecord edgeRecord, Vertex start, Vertex end)
        {
            if (!ReferenceEquals(start, end) && ((start.Position | end.Position) > Precision.eps))
                throw Error(edgeRecord, "An edge without a curve has different endpoints.");
            return null;
        }

        /// <summary>
        /// Chooses the curve builder from the curve record's name. Only straight, ellipse and
        /// intcurve records are handled; any other name throws, and nothing is approximated.
        /// </summary>
        private ICurve BuildCurve(SatRecord edgeRecord, int curveReference, Vertex start, Vertex end,
            double startParameter, double endParameter, bool curveForward)
        {
            SatRecord curveRecord = Record(curveReference);
            switch (BaseRecordName(curveRecord.Name))
            {
                case "straight-curve":
                    ParseStraightCurve(curveRecord);
                    // A straight edge is built from its vertices; the line record is only parsed
                    // to check its format.
                    if ((start.Position | end.Position) <= PrecisionValue)
                        throw Error(edgeRecord, "A straight edge has coincident endpoints.");
                    // No body transform is applied to this line, because both vertex positions
                    // have already been transformed.
                    return Line.TwoPoints(start.Position, end.Position);
                case "ellipse-curve":
                    return BuildEllipseCurve(curveRecord, start, end, startParameter, endParameter, curveForward);
                case "intcurve-curve":
                    return BuildIntCurve(curveRecord, start, end, startParameter, endParameter, curveForward);
                default:
                    throw Unsupported(curveRecord, "edge curve");
            }
        }

        private void ParseStraightCurve(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            cursor.ReadPoint(CoordinateScale, "line root");
            cursor.ReadVector("line direction");
            cursor.ReadInterval(CoordinateScale, "line range");
        }

        /// <summary>
        /// Edge parameters are angles on the ellipse. The sign is flipped when the edge runs
        /// against the curve. Vertex positions serve as a fallback and as the final check on every
        /// result.
        /// </summary>
        private ICurve BuildEllipseCurve(SatRecord record, Vertex start, Vertex end,
            double edgeStartParameter, double edgeEndParameter, bool curveForward)
        {
            // The centre and major axis are scaled to output units, while the normal is only
            // normalized and the ratio has no unit. The range is read with scale 1 because it
            // holds angles, not lengths.
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            GeoPoint center = cursor.ReadPoint(CoordinateScale, "ellipse center");
            GeoVector normal = Normalized(cursor.ReadVector("ellipse normal"), record, "ellipse normal");
            GeoVector major = CoordinateScale * cursor.ReadVector("ellipse major axis");
            double ratio = cursor.ReadDouble("ellipse ratio");
            SatInterval range = cursor.ReadInterval(1d, "ellipse range");
            if (major.Length <= Precision.eps || !IsFinite(ratio) || Math.Abs(ratio) <= 1e-15)
                throw Error(record, "The ellipse axes are degenerate.");
            // The minor axis is the normal × major scaled by the ratio. Example: major (10,0,0),
            // normal (0,0,1), ratio 0.5 gives minor (0,5,0).
            GeoVector minor = ratio * (normal ^ major);
            if (minor.Length <= Precision.eps) throw Error(record, "The ellipse minor axis is degenerate.");

            Ellipse circle = Ellipse.Construct();
            circle.SetEllipseCenterAxis(center, major, minor);
            // This unbounded copy is used only for ParameterOf. It must carry the body transform
            // because the vertices were already transformed when they were built.
            ApplyBodyTransform(circle);
            // Angles are in radians on the ellipse spanned by the major and minor axes, with angle
            // 0 on the major axis.
            double startAngle;
            double sweep;
            if (document.Header.VersionCode > 400
                && IsFinite(edgeStartParameter) && IsFinite(edgeEndParameter))
            {
                // When the edge runs against the curve, the angles are negated. For example, edge
                // parameters 0.5 and 1.5 on a reversed edge give a start of −0.5 and an end of
                // −1.5, so the sweep is −1.
                startAngle = curveForward ? edgeStartParameter : -edgeStartParameter;
                double edgeEndAngle = curveForward ? edgeEndParameter : -edgeEndParameter;
                sweep = edgeEndAngle - startAngle;
            }
            else
            {
                // Without an explicit edge interval the span is derived from the
                // parameters of the start and end vertices.
                startAngle = circle.ParameterOf(start.Position);
                double edgeEndAngle = circle.ParameterOf(end.Position);
                sweep = edgeEndAngle - startAngle;
                // The sweep is wrapped into the travel direction. For example, a forward edge from
                // angle 3 to angle 1 gives −2, which becomes −2 + 2π ≈ 4.28.
                if (curveForward)
                {
                    while (sweep < 0d) sweep += Math.PI * 2d;
                }
                else
                {
                    while (sweep > 0d) sweep -= Math.PI * 2d;
                }
            }
            // An edge counts as closed when its vertices are the same object or lie within the
            // import precision.
            bool closedEdge = ReferenceEquals(start, end) || (start.Position | end.Position) <= PrecisionValue;
            // A closed edge with zero span is a full loop. The curve range is used when it has a
            // distinct span; otherwise the loop is a full ±2π turn.
            if (closedEdge && Math.Abs(sweep) < 1e-10)
            {
                if (range.LowerFinite && range.UpperFinite &&
                    Math.Abs(range.Upper - range.Lower) > 1e-10)
                {
                    // Some closed ellipse edges carry a distinct curve parameter range
                    // while keeping the same start and end vertex.
                    startAngle = range.Lower;
                    sweep = range.Upper - range.Lower;
                    // For a reversed closed edge only the sign of the range span is flipped, so
                    // the arc runs negatively from the range's lower bound.
                    if (!curveForward) sweep = -Math.Abs(sweep);
                }
                else
                {
                    sweep = curveForward ? Math.PI * 2d : -Math.PI * 2d;
                }
            }
            while (sweep > Math.PI * 2d + 1e-8) sweep -= Math.PI * 2d;
            while (sweep < -(Math.PI * 2d + 1e-8)) sweep += Math.PI * 2d;
            while (startAngle >= Math.PI) startAngle -= Math.PI * 2d;
            while (startAngle < -Math.PI) startAngle += Math.PI * 2d;
            Ellipse arc = Ellipse.Construct();
            arc.SetEllipseArcCenterAxis(center, major, minor, startAngle, sweep);
            ApplyBodyTransform(arc);
            // The sum of both endpoint gaps is used, so the tolerance below covers the two ends
            // together.
            double endpointError = (arc.StartPoint | start.Position) + (arc.EndPoint | end.Position);
            // Example: with precision 1e-6 and a 1000 mm major axis, the tolerance is max(2e-5,
            // 1e-6) = 2e-5.
            double endpointTolerance = Math.Max(PrecisionValue * 20d,
                Math.Max(major.Length, minor.Length) * 1e-9);
            if (endpointError > endpointTolerance)
            {
                // If a source SAT file violates the implied endpoint-angle convention,
                // derive the interval from the actual vertices rather than ignoring the
                // geometric endpoints.
                startAngle = circle.ParameterOf(start.Position);
                double endAngle = circle.ParameterOf(end.Position);
                sweep = endAngle - startAngle;
                // Distinct end vertices get the shortest sweep in the curve direction. A shared or
                // coincident vertex means a full turn.
                if (!ReferenceEquals(start, end) && ((start.Position | end.Position) > PrecisionValue))
                {
                    if (curveForward) while (sweep < 0d) sweep += Math.PI * 2d;
                    else while (sweep > 0d) sweep -= Math.PI * 2d;
                }
                else sweep = curveForward ? Math.PI * 2d : -Math.PI * 2d;
                arc.SetEllipseArcCenterAxis(center, major, minor, startAngle, sweep);
                ApplyBodyTransform(arc);
                endpointError = (arc.StartPoint | start.Position) + (arc.EndPoint | end.Position);
                // After the vertex-based rebuild there is no further fallback; a remaining gap is
                // reported as an error.
                if (endpointError > endpointTolerance)
                    throw Error(record, "Ellipse endpoints do not match the SAT vertices.");
            }
            return arc;
        }

        /// <summary>
        /// Builds a vertex from the point record named by the last reference in the vertex data,
        /// scaled and body-transformed. The result is cached by record index, so every edge that
        /// uses the vertex gets the same object.
        /// </summary>
        private Vertex BuildVertex(int reference)
        {
            // The error carries no record context, because only the reference number is known
            // here.
            if (reference < 0) throw Error(null, "A required vertex reference is null.");
            if (vertices.TryGetValue(reference, out Vertex cached)) return cached;
            SatRecord vertexRecord = Record(reference, "vertex");
            SatCursor cursor = Cursor(vertexRecord, SatRecordKind.Topology);
            cursor.ReadReference("owner edge");
            int pointReference = -1;
            // The point reference is the last $-token in the vertex data.
            while (cursor.HasMore)
            {
                string token = cursor.ReadToken("vertex data");
                if (SatCursor.TryParseReference(token, out int parsed)) pointReference = parsed;
            }
            if (pointReference < 0) throw Error(vertexRecord, "The vertex has no point reference.");
            SatRecord pointRecord = Record(pointReference, "point", vertexRecord);
            SatCursor pointCursor = Cursor(pointRecord, SatRecordKind.Geometry);
            // The body transform is applied once, when the vertex is first built; the cached
            // object is then reused without transforming it again.
            Vertex vertex = new Vertex(TransformPoint(pointCursor.ReadPoint(CoordinateScale, "point position")));
            vertices[reference] = vertex;
            return vertex;
        }

        /// <summary>
        /// Chooses the surface builder from the record name. BaseRecordName maps only edge, coedge
        /// and vertex variants, so surface names must match exactly.
        /// </summary>
        private ISurface BuildSurface(int reference)
        {
            SatRecord record = Record(reference);
            switch (BaseRecordName(record.Name))
            {
                case "plane-surface":
                    return BuildPlaneSurface(record);
                case "cone-surface":
                    return BuildConeSurface(record);
                case "sphere-surface":
                    return BuildSphereSurface(record);
                case "torus-surface":
                    return BuildTorusSurface(record);
                case "spline-surface":
                    return BuildSplineSurface(record);
                default:
                    throw Unsupported(record, "face surface");
            }
        }

        /// <summary>
        /// Reads a spline surface's sense and subtype. Inline exact or rbblnsur data is parsed here
        /// and cached in the subtype table; a "ref" resolves to an earlier definition. The result
        /// is transformed, then reversed when the sense is "reversed".
        /// </summary>
        private ISurface BuildSplineSurface(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            string sense = cursor.ReadToken("spline surface sense");
            if (sense != "forward" && sense != "reversed")
                throw Error(record, "Unknown spline surface sense '" + sense + "'.");
            cursor.Expect("{", "spline surface subtype opening");
            // This position lies just after "{", the same location PrepareSubtypeTable registered,
            // so CacheSubtypeValue finds the matching entry.
            int subtypePosition = cursor.Position;
            string subtype = cursor.ReadToken("spline surface subtype");
            NurbsSurfaceData data;
            if (subtype == "exactsur")
            {
                data = ParseExactNurbsSurface(cursor, record);
                CacheSubtypeValue(record, subtypePosition, data);
            }
            else if (subtype == "rbblnsur")
            {
                // rbblnsur carries an embedded exact NURBS definition.
                data = ParseEmbeddedNurbsSurface(cursor, record, subtype);
                CacheSubtypeValue(record, subtypePosition, data);
            }
            else if (subtype == "ref")
            {
                // The ref operand is a plain integer index into the subtype table, not a $-record
                // reference.
                int subtypeReference = cursor.ReadInteger("spline surface subtype reference");
                data = ResolveSurfaceSubtype(subtypeReference, record);
            }
            else
            {
                throw Error(record, "Unsupported spline surface subtype '" + subtype + "'.");
            }

            // Reversing orientation after the transform flips the normal of the surface that is
            // actually returned.
            ISurface surface = ApplyBodyTransform(data.Create());
            if (sense == "reversed") surface.ReverseOrientation();
            return surface;
        }

        /// <summary>
        /// Builds a B-spline edge curve from exact or referenced NURBS data. It trims the curve to
        /// the edge parameter interval, applies the body transform, orients the curve, and then
        /// requires its ends to meet the edge's vertices within a tolerance.
        /// </summary>
        private ICurve BuildIntCurve(SatRecord record, Vertex start, Vertex end,
            double edgeStartParameter, double edgeEndParameter, bool edgeForward)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            string sense = cursor.ReadToken("intcurve sense");
            if (sense != "forward" && sense != "reversed")
                throw Error(record, "Unknown intcurve sense '" + sense + "'.");
            cursor.Expect("{", "intcurve subtype opening");
            int subtypePosition = cursor.Position;
            string subtype = cursor.ReadToken("intcurve subtype");
            NurbsCurveData data;
            if (subtype == "exactcur")
            {
                data = ParseExactNurbsCurve(cursor, record);
                CacheSubtypeValue(record, subtypePosition, data);
            }
            else if (subtype == "surfintcur" || subtype == "bldcur" || subtype == "offintcur")
            {
                // These procedural subtypes are read through the exact NURBS data that
                // follows the subtype marker.
                data = ParseExactNurbsCurve(cursor, record);
                CacheSubtypeValue(record, subtypePosition, data);
            }
            else if (subtype == "ref")
            {
                int subtypeReference = cursor.ReadInteger("intcurve subtype reference");
                data = ResolveCurveSubtype(subtypeReference, record);
            }
            else
            {
                throw Error(record, "Unsupported intcurve subtype '" + subtype + "'.");
            }

            // The relative sense of the intcurve and the edge selects the traversal of the
            // stored curve's parameter range.
            bool intcurveForward = sense == "forward";
            bool sameCurveTraversal = intcurveForward == edgeForward;
            double knotSign = sameCurveTraversal ? 1d : -1d;
            // Parameters are negated when the traversals differ. For example, edge parameters 2
            // and 5 on opposite senses give −2 and −5; the spline is built on [−5, −2] and then
            // reversed below, because the end is lower than the start.
            double startParameter = IsFinite(edgeStartParameter)
                ? knotSign * edgeStartParameter
                : (sameCurveTraversal ? data.Knots[0] : data.Knots[data.Knots.Length - 1]);
            double endParameter = IsFinite(edgeEndParameter)
                ? knotSign * edgeEndParameter
                : (sameCurveTraversal ? data.Knots[data.Knots.Length - 1] : data.Knots[0]);
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_SAT_IMPORT") == "1")
            {
                Console.Error.WriteLine("[SAT intcurve] $" + record.Index.ToString(CultureInfo.InvariantCulture) +
                    " " + subtype + " " + sense + " parameters=" +
                    startParameter.ToString("R", CultureInfo.InvariantCulture) + "/" +
                    endParameter.ToString("R", CultureInfo.InvariantCulture) + " knots=" +
                    data.Knots[0].ToString("R", CultureInfo.InvariantCulture) + "/" +
                    data.Knots[data.Knots.Length - 1].ToString("R", CultureInfo.InvariantCulture));
            }
            // The spline is built over an ascending interval, then reversed if the edge runs
            // toward lower parameters.
            ICurve curve = data.Create(Math.Min(startParameter, endParameter),
                Math.Max(startParameter, endParameter), record);
            // The transform is applied before the endpoint comparison, because the vertex
            // positions have already been transformed.
            ApplyBodyTransform(curve);
            bool parameterReversed = endParameter < startParameter;
            if (parameterReversed) curve.Reverse();
            double endpointError = (curve.StartPoint | start.Position) + (curve.EndPoint | end.Position);
            double reversedEndpointError = (curve.StartPoint | end.Position) + (curve.EndPoint | start.Position);
            // The endpoint tolerance is anchored to the model precision and the curve extent.
            double endpointTolerance = Math.Max(PrecisionValue * 50d,
                ((IOctTreeInsertable)curve).GetExtent(0d).Size * 1e-8);
            // Flips the curve only when the reversed match is better by more than the tolerance.
            // This keeps a closed or near-symmetric curve from flipping on noise.
            if (reversedEndpointError + endpointTolerance < endpointError)
            {
                curve.Reverse();
                endpointError = reversedEndpointError;
            }
            if (endpointError > endpointTolerance)
                throw Error(record, "NURBS curve endpoints do not match the SAT vertices. parameters=" +
                    startParameter.ToString("R", CultureInfo.InvariantCulture) + "/" +
                    endParameter.ToString("R", CultureInfo.InvariantCulture) + " curve=" +
                    curve.StartPoint + " -> " + curve.EndPoint + " vertices=" +
                    start.Position + " -> " + end.Position + " gap=" +
                    endpointError.ToString("R", CultureInfo.InvariantCulture));
            return curve;
        }

        /// <summary>
        /// Reads the singularity token and hands it to the shared parser, which accepts only
        /// "full".
        /// </summary>
        private NurbsSurfaceData ParseExactNurbsSurface(SatCursor cursor, SatRecord record)
        {
            string singularity = cursor.ReadToken("NURBS surface singularity");
            return ParseExactNurbsSurface(cursor, record, singularity);
        }

        /// <summary>
        /// Skips to the first "full" token at the top nesting level of the subtype. A "full" inside
        /// nested braces belongs to a sub-definition and is ignored. Reaching the closing brace of
        /// the subtype without finding one throws.
        /// </summary>
        private NurbsSurfaceData ParseEmbeddedNurbsSurface(SatCursor cursor, SatRecord record,
            string subtype)
        {
            int depth = 0;
            while (cursor.HasMore)
            {
                string token = cursor.ReadToken(subtype + " surface data");
                if (token == "{") ++depth;
                else if (token == "}")
                {
                    if (depth == 0) break;
                    --depth;
                }
                else if (token == "full" && depth == 0)
                {
                    return ParseExactNurbsSurface(cursor, record, token);
                }
            }
            throw Error(record, "The " + subtype + " surface has no embedded NURBS representation.");
        }

        /// <summary>
        /// Parses a full exact NURBS surface from the cursor: its kind, both degrees and closures,
        /// two knot vectors, and then the pole grid with optional weights. Singularity flags are
        /// skipped.
        /// </summary>
        private NurbsSurfaceData ParseExactNurbsSurface(SatCursor cursor, SatRecord record,
            string singularity)
        {
            if (singularity != "full")
                throw Error(record, "Only full exact NURBS surfaces are supported, found '" + singularity + "'.");
            string kind = cursor.ReadToken("NURBS surface kind");
            // "nurbs" means rational, with a weight after each pole; "nubs" means non-rational.
            // Any other kind throws.
            bool rational = kind == "nurbs";
            if (!rational && kind != "nubs")
                throw Error(record, "Unsupported exact surface representation '" + kind + "'.");
            int uDegree = cursor.ReadInteger("NURBS surface u degree");
            int vDegree = cursor.ReadInteger("NURBS surface v degree");
            string uClosure = cursor.ReadToken("NURBS surface u closure");
            string vClosure = cursor.ReadToken("NURBS surface v closure");
            ValidateClosure(uClosure, record, "u");
            ValidateClosure(vClosure, record, "v");
            // The per-direction singularity tokens are read only to reach the knot counts; their
            // values are not used.
            cursor.ReadToken("NURBS surface u singularity");
            cursor.ReadToken("NURBS surface v singularity");
            int uKnotCount = cursor.ReadInteger("NURBS surface u knot count");
            int vKnotCount = cursor.ReadInteger("NURBS surface v knot count");
            ReadKnots(cursor, uKnotCount, uDegree, record, "u", out double[] uKnots, out int[] uMults,
                out int uPoleCount);
            ReadKnots(cursor, vKnotCount, vDegree, record, "v", out double[] vKnots, out int[] vMults,
                out int vPoleCount);
            // The pole grid is indexed [u, v], with its sizes taken from the pole counts computed
            // by ReadKnots.
            var poles = new GeoPoint[uPoleCount, vPoleCount];
            double[,] weights = rational ? new double[uPoleCount, vPoleCount] : null;
            // Poles come v-major in the file: u varies fastest. Each pole is followed by its
            // weight only when the surface is rational ("nurbs").
            for (int vIndex = 0; vIndex < vPoleCount; ++vIndex)
            {
                for (int uIndex = 0; uIndex < uPoleCount; ++uIndex)
                {
                    poles[uIndex, vIndex] = cursor.ReadPoint(CoordinateScale, "NURBS surface pole");
                    if (rational) weights[uIndex, vIndex] = cursor.ReadDouble("NURBS surface weight");
                }
            }
            return new NurbsSurfaceData(poles, weights, uKnots, vKnots, uMults, vMults,
                uDegree, vDegree, uClosure == "periodic", vClosure == "periodic");
        }

        /// <summary>
        /// Curve counterpart of the exact surface parser: one degree, one closure, one knot vector,
        /// and poles with weights when the curve is rational.
        /// </summary>
        private NurbsCurveData ParseExactNurbsCurve(SatCursor cursor, SatRecord record)
        {
            string singularity = cursor.ReadToken("NURBS curve singularity");
            if (singularity != "full")
                throw Error(record, "Only full exact NURBS curves are supported, found '" + singularity + "'.");
            string kind = cursor.ReadToken("NURBS curve kind");
            bool rational = kind == "nurbs";
            if (!rational && kind != "nubs")
                throw Error(record, "Unsupported exact curve representation '" + kind + "'.");
            int degree = cursor.ReadInteger("NURBS curve degree");
            string closure = cursor.ReadToken("NURBS curve closure");
            ValidateClosure(closure, record, "curve");
            int knotCount = cursor.ReadInteger("NURBS curve knot count");
            ReadKnots(cursor, knotCount, degree, record, "curve", out double[] knots,
                out int[] multiplicities, out int poleCount);
            var poles = new GeoPoint[poleCount];
            double[] weights = rational ? new double[poleCount] : null;
            for (int i = 0; i < poleCount; ++i)
            {
                poles[i] = cursor.ReadPoint(CoordinateScale, "NURBS curve pole");
                if (rational) weights[i] = cursor.ReadDouble("NURBS curve weight");
            }
            // Only "periodic" sets the periodic flag; "closed" is treated the same as "open".
            return new NurbsCurveData(poles, weights, knots, multiplicities, degree, closure == "periodic");
        }

        /// <summary>
        /// Each knot is stored once with its multiplicity. Pole count = sum of multiplicities −
        /// (degree − 1). Example: degree 3 with knots 0,1,2 and multiplicities 1,2,1 gives 4 − 2 =
        /// 2 poles, which is below degree+1 = 4 and is rejected. The end multiplicities are then
        /// overwritten to degree+1 for the clamped form the constructors take.
        /// </summary>
        private static void ReadKnots(SatCursor cursor, int count, int degree, SatRecord record,
            string direction, out double[] knots, out int[] multiplicities, out int poleCount)
        {
            // A degree below 1 or fewer than two distinct knots cannot form a curve and is
            // rejected before anything is read.
            if (degree < 1 || count < 2) throw Error(record, "The NURBS " + direction + " knot definition is invalid.");
            knots = new double[count];
            multiplicities = new int[count];
            int totalMultiplicity = 0;
            for (int i = 0; i < count; ++i)
            {
                knots[i] = cursor.ReadDouble("NURBS " + direction + " knot");
                multiplicities[i] = cursor.ReadInteger("NURBS " + direction + " multiplicity");
                if (multiplicities[i] < 1) throw Error(record, "A NURBS knot multiplicity is less than one.");
                // Requires strictly increasing knots because repeats must already be folded into
                // the multiplicity. Equal neighbours would count a knot twice.
                if (i > 0 && knots[i] <= knots[i - 1])
                    throw Error(record, "NURBS knots are not strictly increasing.");
                totalMultiplicity += multiplicities[i];
            }
            // This must be computed from the multiplicities as read, before the end multiplicities
            // are overwritten below.
            poleCount = totalMultiplicity - (degree - 1);
            // The minimum is degree+1 poles. For example, degree 2 with multiplicities 3,1,3 gives
            // 7 − 1 = 6 poles, which is accepted.
            if (poleCount < degree + 1) throw Error(record, "The NURBS pole count is invalid.");
            // The end knots are stored with multiplicity degree+1; interior multiplicities
            // remain as read.
            multiplicities[0] = degree + 1;
            multiplicities[multiplicities.Length - 1] = degree + 1;
        }

        /// <summary>
        /// Only the three closure words are accepted; any other token fails the import.
        /// </summary>
        private static void ValidateClosure(string closure, SatRecord record, string direction)
        {
            if (closure != "open" && closure != "closed" && closure != "periodic")
                throw Error(record, "Unknown NURBS " + direction + " closure '" + closure + "'.");
        }

        /// <summary>
        /// Numbers every inline subtype definition in the document so that "ref n" can resolve to
        /// the n-th entry. Registration order is record-index order, then token order within a
        /// record. Changing this order changes what every ref index points at. This must run before
        /// any body is built.
        /// </summary>
        private void PrepareSubtypeTable()
        {
            // The table is rebuilt for each document, so indexes from an earlier import never
            // carry over.
            subtypeEntries.Clear();
            subtypeLocations.Clear();
            foreach (SatRecord record in document.Records.Values)
            {
                string baseName = BaseRecordName(record.Name);
                if (baseName == "spline-surface")
                {
                    // Every spline-surface and intcurve record is scanned here, even those no body
                    // uses, so a malformed prefix in any of them stops the import.
                    SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
                    cursor.ReadToken("spline surface sense");
                    cursor.Expect("{", "spline surface subtype opening");
                    RegisterSubtype(record, cursor.Position, SubtypeKind.Surface);
                }
                else if (baseName == "intcurve-curve")
                {
                    SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
                    cursor.ReadToken("intcurve sense");
                    cursor.Expect("{", "intcurve subtype opening");
                    RegisterSubtype(record, cursor.Position, SubtypeKind.Curve);
                }
                else if (baseName == "pcurve")
                {
                    SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
                    // Only type 0 pcurves carry an inline subtype. They are registered so that
                    // later indexes line up, even though pcurves are never built.
                    int type = cursor.ReadInteger("pcurve type");
                    if (type == 0)
                    {
                        cursor.ReadToken("pcurve sense");
                        cursor.Expect("{", "pcurve subtype opening");
                        RegisterSubtype(record, cursor.Position, SubtypeKind.Pcurve);
                    }
                }
                // The token scan also finds nested spline/intcurve definitions that the typed
                // branches above do not reach. The typed branch registers first, so when it and
                // this scan find the same location, RegisterSubtype's key check drops the
                // duplicate.
                for (int i = 0; i + 3 < record.Tokens.Count; ++i)
                {
                    if ((record.Tokens[i] == "spline" || record.Tokens[i] == "intcurve") &&
                        (record.Tokens[i + 1] == "forward" || record.Tokens[i + 1] == "reversed") &&
                        record.Tokens[i + 2] == "{")
                    {
                        RegisterSubtype(record, i + 3,
                            record.Tokens[i] == "spline" ? SubtypeKind.Surface : SubtypeKind.Curve);
                    }
                }
            }
        }

        /// <summary>
        /// Adds one table slot for the subtype definition that starts at the given token, unless it
        /// is a ref or its location has already been registered. A position outside the record
        /// throws.
        /// </summary>
        private void RegisterSubtype(SatRecord record, int subtypePosition, SubtypeKind kind)
        {
            if (subtypePosition < 0 || subtypePosition >= record.Tokens.Count)
                throw Error(record, "The subtype definition is incomplete.");
            // A "ref" marker only points at an earlier definition, so it gets no table slot of its
            // own. Registering it would shift every later index.
            if (record.Tokens[subtypePosition] == "ref") return;
            long key = SubtypeLocationKey(record.Index, subtypePosition);
            // Skipping an existing location stops the typed pass and the token scan from giving
            // one definition two slots.
            if (subtypeLocations.ContainsKey(key)) return;
            SubtypeEntry entry = new SubtypeEntry(record, subtypePosition, kind);
            subtypeEntries.Add(entry);
            subtypeLocations.Add(key, entry);
        }

        /// <summary>
        /// Stores the parsed value only when the location was registered. The same definition is
        /// not parsed again when a later ref resolves to it.
        /// </summary>
        private void CacheSubtypeValue(SatRecord record, int subtypePosition, object value)
        {
            // Locations that were never registered, such as a ref's own position, are silently
            // ignored.
            if (subtypeLocations.TryGetValue(SubtypeLocationKey(record.Index, subtypePosition), out SubtypeEntry entry))
                entry.Value = value;
        }

        /// <summary>
        /// Parses the referenced definition lazily from its recorded token position when no direct
        /// build has cached it yet. The Value type check rejects a slot that holds a different kind
        /// of data.
        /// </summary>
        private NurbsSurfaceData ResolveSurfaceSubtype(int index, SatRecord owner)
        {
            SubtypeEntry entry = Subtype(index, owner, SubtypeKind.Surface);
            if (entry.Value == null)
            {
                // The cursor starts directly at the subtype name, so no attribute or identity
                // prefix is read here.
                SatCursor cursor = new SatCursor(entry.Record, entry.Position);
                string subtype = cursor.ReadToken("referenced surface subtype");
                if (subtype == "rbblnsur")
                    entry.Value = ParseEmbeddedNurbsSurface(cursor, entry.Record, subtype);
                else if (subtype == "exactsur")
                    entry.Value = ParseExactNurbsSurface(cursor, entry.Record);
                else
                    throw Error(entry.Record, "Unsupported referenced surface subtype '" + subtype + "'.");
            }
            // The Value type check also covers a value cached by a direct build, so a mismatched
            // entry fails here rather than later.
            if (!(entry.Value is NurbsSurfaceData data))
                throw Error(owner, "Subtype reference " + index.ToString(CultureInfo.InvariantCulture) +
                    " is not a NURBS surface.");
            return data;
        }

        private NurbsCurveData ResolveCurveSubtype(int index, SatRecord owner)
        {
            SubtypeEntry entry = Subtype(index, owner, SubtypeKind.Curve);
            if (entry.Value == null)
            {
                // Referenced procedural intcurves are read through their exact NURBS data.
                SatCursor cursor = new SatCursor(entry.Record, entry.Position);
                string subtype = cursor.ReadToken("referenced curve subtype");
                if (subtype != "exactcur" && subtype != "surfintcur" &&
                    subtype != "bldcur" && subtype != "offintcur")
                    throw Error(entry.Record, "Unsupported referenced curve subtype '" + subtype + "'.");
                // ParseExactNurbsCurve reads the singularity token next, so the data must follow
                // the subtype name directly.
                entry.Value = ParseExactNurbsCurve(cursor, entry.Record);
            }
            if (!(entry.Value is NurbsCurveData data))
                throw Error(owner, "Subtype reference " + index.ToString(CultureInfo.InvariantCulture) +
                    " is not a NURBS curve.");
            return data;
        }

        /// <summary>
        /// Index ranges over the whole document's table, not just the current body. The kind check
        /// stops a curve ref from landing on a surface slot, or the reverse.
        /// </summary>
        private SubtypeEntry Subtype(int index, SatRecord owner, SubtypeKind expectedKind)
        {
            // A negative index or one past the end of the table is rejected with the owning record
            // named in the message.
            if (index < 0 || index >= subtypeEntries.Count)
                throw Error(owner, "Subtype reference " + index.ToString(CultureInfo.InvariantCulture) +
                    " does not exist.");
            SubtypeEntry entry = subtypeEntries[index];
            if (entry.Kind != expectedKind)
                throw Error(owner, "Subtype reference " + index.ToString(CultureInfo.InvariantCulture) +
                    " refers to " + entry.Kind.ToString().ToLowerInvariant() + ", not " +
                    expectedKind.ToString().ToLowerInvariant() + ".");
            return entry;
        }

        /// <summary>
        /// Packs the record index into the high 32 bits and the token position into the low 32.
        /// Casting the position to uint stops a negative int from sign-extending over the index.
        /// Example: record 5, position 3 gives 0x0000000500000003.
        /// </summary>
        private static long SubtypeLocationKey(int recordIndex, int tokenPosition) =>
            ((long)recordIndex << 32) | (uint)tokenPosition;

        /// <summary>
        /// Builds a plane from its location, normal and u direction. The u direction is made
        /// orthogonal to the normal, and v is their cross product. For example, normal (0,0,1) and
        /// u (1,0,1) give u (1,0,0) and v (0,1,0); reverse_v flips v. The range fields are read but
        /// not used.
        /// </summary>
        private ISurface BuildPlaneSurface(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            GeoPoint location = cursor.ReadPoint(CoordinateScale, "plane location");
            GeoVector normal = Normalized(cursor.ReadVector("plane normal"), record, "plane normal");
            GeoVector uDirection = cursor.ReadVector("plane u direction");
            uDirection = Orthogonalized(uDirection, normal, record, "plane u direction");
            string vSense = cursor.ReadToken("plane v sense");
            cursor.ReadInterval(CoordinateScale, "plane u range");
            cursor.ReadInterval(CoordinateScale, "plane v range");
            GeoVector vDirection = normal ^ uDirection;
            if (vSense == "reverse_v") vDirection = -vDirection;
            else if (vSense != "forward_v") throw Error(record, "Unknown plane v sense '" + vSense + "'.");
            ISurface plane = new PlaneSurface(location, uDirection, vDirection);
            return ApplyBodyTransform(plane);
        }

        /// <summary>
        /// Builds a cylinder or a cone from an elliptical base. The centre and major axis are
        /// scaled; the sine picks the case, and the cosine and ranges are read only to keep the
        /// cursor aligned.
        /// </summary>
        private ISurface BuildConeSurface(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            GeoPoint center = cursor.ReadPoint(CoordinateScale, "cone center");
            GeoVector axis = Normalized(cursor.ReadVector("cone axis"), record, "cone axis");
            GeoVector major = CoordinateScale * cursor.ReadVector("cone major axis");
            double ratio = cursor.ReadDouble("cone ratio");
            cursor.ReadInterval(CoordinateScale, "cone range");
            double sine = cursor.ReadDouble("cone sine");
            cursor.ReadDouble("cone cosine");
            // The reference radius field exists only from version 4.0 on; it is read and
            // discarded.
            if (document.Header.VersionCode >= 400) cursor.ReadDouble("cone reference radius");
            string sense = cursor.ReadToken("cone surface sense");
            cursor.ReadInterval(1d, "cone u range");
            cursor.ReadInterval(CoordinateScale, "cone v range");
            if (sense != "forward" && sense != "reversed")
                throw Error(record, "Unknown cone surface sense '" + sense + "'.");
            if (major.Length <= Precision.eps || !IsFinite(ratio) || Math.Abs(ratio) <= 1e-15)
                throw Error(record, "The cone/cylinder radius is degenerate.");

            // A near-zero sine means a cylinder.
            if (Math.Abs(sine) <= 1e-14)
            {
                GeoVector minor = ratio * (axis ^ major);
                ISurface cylinder = new CylindricalSurface(center, major, minor, axis);
                if (sense == "reversed") cylinder.ReverseOrientation();
                return ApplyBodyTransform(cylinder);
            }

            // The sine is clamped to [−1, 1] before Asin, so rounding just past 1 does not produce
            // NaN.
            double halfAngle = Math.Asin(Math.Max(-1d, Math.Min(1d, sine)));
            double tangent = Math.Tan(halfAngle);
            if (!IsFinite(tangent) || Math.Abs(tangent) <= 1e-15)
                throw Error(record, "The cone opening angle is invalid.");
            // Apex lies at major radius / tan(half angle) along the axis. Example: radius 10 and a
            // 45° half angle put the apex 10 below the centre. The axis is flipped when this
            // distance is negative.
            double apexDistance = major.Length / tangent;
            GeoPoint apex = center - apexDistance * axis;
            // With a negative sine the apex lies on the other side of the centre, so the axis is
            // flipped to keep pointing away from the apex.
            GeoVector coneAxis = apexDistance >= 0d ? axis : -axis;
            GeoVector xDirection = major.Normalized;
            // The y direction has length |ratio| while x is unit length, which keeps the base
            // ellipse's axis ratio.
            GeoVector yDirection = Math.Abs(ratio) * (coneAxis ^ xDirection);
            ISurface cone = new ConicalSurface(apex, xDirection, yDirection, coneAxis, Math.Abs(halfAngle), 0d);
            if (sense == "reversed") cone.ReverseOrientation();
            return ApplyBodyTransform(cone);
        }

        /// <summary>
        /// Builds a sphere whose three axis vectors are the u origin, pole × u origin, and the
        /// pole, each scaled by the absolute radius. The u origin is first made orthogonal to the
        /// pole.
        /// </summary>
        private ISurface BuildSphereSurface(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            GeoPoint center = cursor.ReadPoint(CoordinateScale, "sphere center");
            // The absolute value means a negative radius in the file gives the same sphere.
            double radius = Math.Abs(cursor.ReadDouble("sphere radius") * CoordinateScale);
            GeoVector uOrigin = Normalized(cursor.ReadVector("sphere u origin"), record, "sphere u origin");
            GeoVector pole = Normalized(cursor.ReadVector("sphere pole"), record, "sphere pole");
            string vSense = cursor.ReadToken("sphere v sense");
            cursor.ReadInterval(1d, "sphere u range");
            cursor.ReadInterval(1d, "sphere v range");
            if (vSense != "forward_v" && vSense != "reverse_v")
                throw Error(record, "Unknown sphere v sense '" + vSense + "'.");
            if (radius <= Precision.eps) throw Error(record, "The sphere radius is degenerate.");
            uOrigin = Orthogonalized(uOrigin, pole, record, "sphere u origin");
            GeoVector yDirection = pole ^ uOrigin;
            // reverse_v flips the pole, which reverses the orientation.
            if (vSense == "reverse_v") pole = -pole;
            ISurface sphere = new SphericalSurface(center, radius * uOrigin, radius * yDirection, radius * pole);
            return ApplyBodyTransform(sphere);
        }

        /// <summary>
        /// Builds a torus from its centre, axis, radii and u origin. The u origin is made
        /// orthogonal to the axis, and reverse_v flips the axis passed to the surface.
        /// </summary>
        private ISurface BuildTorusSurface(SatRecord record)
        {
            SatCursor cursor = Cursor(record, SatRecordKind.Geometry);
            GeoPoint center = cursor.ReadPoint(CoordinateScale, "torus center");
            GeoVector axis = Normalized(cursor.ReadVector("torus axis"), record, "torus axis");
            double majorRadius = cursor.ReadDouble("torus major radius") * CoordinateScale;
            double minorRadius = cursor.ReadDouble("torus minor radius") * CoordinateScale;
            GeoVector uOrigin = cursor.ReadVector("torus u origin");
            uOrigin = Orthogonalized(uOrigin, axis, record, "torus u origin");
            string vSense = cursor.ReadToken("torus v sense");
            cursor.ReadInterval(1d, "torus u range");
            cursor.ReadInterval(1d, "torus v range");
            if (vSense != "forward_v" && vSense != "reverse_v")
                throw Error(record, "Unknown torus v sense '" + vSense + "'.");
            // Both radii must be finite and larger than Precision.eps in magnitude; the major
            // radius is passed on as an absolute value.
            if (!IsFinite(majorRadius) || !IsFinite(minorRadius) ||
                Math.Abs(majorRadius) <= Precision.eps || Math.Abs(minorRadius) <= Precision.eps)
                throw Error(record, "The torus radii are degenerate.");
            GeoVector yDirection = axis ^ uOrigin;
            if (vSense == "reverse_v") axis = -axis;
            ISurface torus = new ToroidalSurface(center, uOrigin, yDirection, axis, Math.Abs(majorRadius), minorRadius);
            return ApplyBodyTransform(torus);
        }

        /// <summary>
        /// Reads 13 values: a 3×3 rotation stored column by column, a translation, and a scale. The
        /// scale multiplies only the rotation part. The translation is scaled to output units like
        /// the other coordinates.
        /// </summary>
        private ModOp BuildTransform(int reference)
        {
            // Transform records are read with the Entity prefix, so no record identity is skipped.
            // Tokens after the 13 values are not read.
            SatRecord record = Record(reference, "transform");
            SatCursor cursor = Cursor(record, SatRecordKind.Entity);
            double[] values = new double[13];
            for (int i = 0; i < values.Length; ++i) values[i] = cursor.ReadDouble("transform value");
            double scale = values[12];
            if (!IsFinite(scale) || Math.Abs(scale) <= 1e-15)
                throw Error(record, "The transform scale is invalid.");
            double translationScale = CoordinateScale;
            // The arguments are row-major for a 3×4 matrix, so values[0..2] form the first column.
            // A pure translation with values[9..11] = (1,2,3) and a header scale of 25.4 moves
            // points by (25.4, 50.8, 76.2).
            return new ModOp(
                values[0] * scale, values[3] * scale, values[6] * scale, values[9] * translationScale,
                values[1] * scale, values[4] * scale, values[7] * scale, values[10] * translationScale,
                values[2] * scale, values[5] * scale, values[8] * scale, values[11] * translationScale);
        }

        /// <summary>
        /// Returns the point unchanged when the body has no transform record.
        /// </summary>
        private GeoPoint TransformPoint(GeoPoint point)
        {
            if (!hasActiveBodyTransform) return point;
            return activeBodyTransform * point;
        }

        /// <summary>
        /// The surface returned by GetModified is the one callers must keep; every surface builder
        /// returns this value.
        /// </summary>
        private ISurface ApplyBodyTransform(ISurface surface)
        {
            if (!hasActiveBodyTransform) return surface;
            return surface.GetModified(activeBodyTransform);
        }

        /// <summary>
        /// The curve is modified in place. A curve that is not an IGeoObject is left untransformed.
        /// </summary>
        private void ApplyBodyTransform(ICurve curve)
        {
            if (hasActiveBodyTransform && curve is IGeoObject geoObject)
                geoObject.Modify(activeBodyTransform);
        }

        /// <summary>
        /// One slot in the subtype table: where the definition starts, which kind of ref may use
        /// it, and, once parsed, its NURBS data.
        /// </summary>
        private sealed class SubtypeEntry
        {
            internal SubtypeEntry(SatRecord record, int position, SubtypeKind kind)
            {
                Record = record;
                Position = position;
                Kind = kind;
            }

            internal SatRecord Record { get; }
            internal int Position { get; }
            internal SubtypeKind Kind { get; }
            /// <summary>
            /// Null until the definition is parsed, whether by a direct build or by a lazy resolve
            /// through a ref.
            /// </summary>
            internal object Value { get; set; }
        }

        /// <summary>
        /// Holds parsed surface arrays so that one definition can back several surfaces. Each
        /// Create call builds a new NurbsSurface from the same arrays.
        /// </summary>
        private sealed class NurbsSurfaceData
        {
            private readonly GeoPoint[,] poles;
            private readonly double[,] weights;
            private readonly double[] uKnots, vKnots;
            private readonly int[] uMults, vMults;
            private readonly int uDegree, vDegree;
            private readonly bool uPeriodic, vPeriodic;

            internal NurbsSurfaceData(GeoPoint[,] poles, double[,] weights, double[] uKnots,
                double[] vKnots, int[] uMults, int[] vMults, int uDegree, int vDegree,
                bool uPeriodic, bool vPeriodic)
            {
                this.poles = poles; this.weights = weights;
                this.uKnots = uKnots; this.vKnots = vKnots;
                this.uMults = uMults; this.vMults = vMults;
                this.uDegree = uDegree; this.vDegree = vDegree;
                this.uPeriodic = uPeriodic; this.vPeriodic = vPeriodic;
            }

            internal ISurface Create() => new NurbsSurface(poles, weights, uKnots, vKnots,
                uMults, vMults, uDegree, vDegree, uPeriodic, vPeriodic);
        }

        private sealed class NurbsCurveData
        {
            private readonly GeoPoint[] poles;
            private readonly double[] weights;
            /// <summary>
            /// Exposed because BuildIntCurve needs the first and last knot when an edge has no
            /// parameter interval.
            /// </summary>
            internal readonly double[] Knots;
            private readonly int[] multiplicities;
            private readonly int degree;
            private readonly bool periodic;

            internal NurbsCurveData(GeoPoint[] poles, double[] weights, double[] knots,
                int[] multiplicities, int degree, bool periodic)
            {
                this.poles = poles; this.weights = weights; Knots = knots;
                this.multiplicities = multiplicities; this.degree = degree; this.periodic = periodic;
            }

            /// <summary>
            /// Builds a B-spline trimmed to the given ascending interval. A rejection by SetData is
            /// reported against the calling curve record, not against the subtype's own record.
            /// </summary>
            internal BSpline Create(double startParameter, double endParameter, SatRecord record)
            {
                BSpline spline = BSpline.Construct();
                if (!spline.SetData(degree, poles, weights, Knots, multiplicities, periodic,
                    startParameter, endParameter))
                    throw Error(record, "RalveLin rejected the exact NURBS curve definition.");
                return spline;
            }
        }

        /// <summary>
        /// Header fields as parsed. The defaults remain in effect for files before version 2.0,
        /// which have no product or tolerance lines.
        /// </summary>
        private sealed class SatHeader
        {
            internal int VersionCode, RecordCount, BodyCount, Flags;
            internal string ProductId = string.Empty, ProductVersion = string.Empty, Date = string.Empty;
            internal double Scale = 1d, AbsoluteResolution = 1e-6, NormalResolution = 1e-10;
        }

        /// <summary>
        /// One parsed record: its index, its entity name, and the tokens after the name up to but
        /// not including the closing "#".
        /// </summary>
        private sealed class SatRecord
        {
            internal int Index;
            internal string Name;
            internal List<string> Tokens;
        }

        /// <summary>
        /// Parsed form of a SAT file: the header plus records sorted by index, which gives a stable
        /// order to every scan over Records.Values.
        /// </summary>
        private sealed class SatDocument
        {
            internal SatHeader Header;
            internal SortedDictionary<int, SatRecord> Records;

            internal static SatDocument Read(string fileName)
            {
                // The file is read as UTF-8, and a byte-order mark, if present, selects the
                // encoding instead.
                using (var reader = new StreamReader(fileName, Encoding.UTF8, true))
                    return Read(reader);
            }

            internal static SatDocument Read(TextReader reader)
            {
                if (reader == null) throw new ArgumentNullException(nameof(reader));
                string firstLine = reader.ReadLine();
                if (string.IsNullOrWhiteSpace(firstLine))
                    throw new InvalidDataException("The SAT header is empty.");
                // The first line must hold at least four integer fields: version, record count,
                // body count and flags.
                string[] fields = Split(firstLine);
                if (fields.Length < 4 || !int.TryParse(fields[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out int version))
                    throw new InvalidDataException("The SAT header version is invalid.");
                // Versions 1.0–7.0 use codes 100–700. Later releases use five-digit codes, and
                // only those listed are accepted.
                bool supportedVersion = version >= 100 && version <= 700 // SAT v1.0-v7.0
                    || version == 20800 || version == 21200 || version == 21500; // ACIS 20.8/21.2/21.5
                if (!supportedVersion)
                {
                    throw new InvalidDataException("Unsupported SAT version " + version.ToString(CultureInfo.InvariantCulture) +
                        ". Supported text SAT versions are 1.0 through 7.0, 20.8, 21.2, and 21.5.");
                }

                SatHeader header = new SatHeader
                {
                    VersionCode = version,
                    RecordCount = ParseInt(fields[1], "record count"),
                    BodyCount = ParseInt(fields[2], "body count"),
                    Flags = ParseInt(fields[3], "header flags")
                };
                // From version 2.0 on, the header has a product line and a tolerance line. Older
                // files keep the defaults of scale 1 and resabs 1e-6.
                if (version >= 200)
                {
                    string productLine = reader.ReadLine();
                    string toleranceLine = reader.ReadLine();
                    if (productLine == null || toleranceLine == null)
                        throw new InvalidDataException("The SAT header is incomplete.");
                    ParseProductLine(productLine, header);
                    string[] tolerances = Split(toleranceLine);
                    if (tolerances.Length < 3) throw new InvalidDataException("The SAT tolerance header is invalid.");
                    // The sign of the unit scale is dropped, and a zero scale is rejected just
                    // below.
                    header.Scale = Math.Abs(ParseDouble(tolerances[0], "model unit scale"));
                    header.AbsoluteResolution = ParseDouble(tolerances[1], "absolute resolution");
                    header.NormalResolution = ParseDouble(tolerances[2], "normal resolution");
                    if (!IsFinite(header.Scale) || header.Scale <= 0d)
                        throw new InvalidDataException("The SAT model unit scale is invalid.");
                }

                // Records may carry an explicit "-n" index; otherwise they number on from the
                // previous one. A "T" record consumes an index but is not stored. An
                // End-of/Begin-of marker stops reading.
                SatLexer lexer = new SatLexer(reader.ReadToEnd());
                SortedDictionary<int, SatRecord> records = new SortedDictionary<int, SatRecord>();
                int nextIndex = 0;
                while (true)
                {
                    string first = lexer.ReadToken();
                    if (first == null) break;
                    int index = nextIndex;
                    string name = first;
                    // A leading "-n" token sets the record index explicitly; for example, "-12
                    // face ..." stores the record as $12.
                    if (first.Length > 1 && first[0] == '-' &&
                        int.TryParse(first.Substring(1), NumberStyles.Integer, CultureInfo.InvariantCulture, out int parsedIndex))
                    {
                        index = parsedIndex;
                        name = lexer.ReadToken();
                        if (name == null) throw new InvalidDataException("A SAT record number has no entity name.");
                    }
                    nextIndex = index + 1;
                    List<string> tokens = new List<string>();
                    string token;
                    while ((token = lexer.ReadToken()) != null && token != "#") tokens.Add(token);
                    if (name.StartsWith("End-of-", StringComparison.Ordinal) ||
                        name.StartsWith("Begin-of-", StringComparison.Ordinal)) break;
                    // A "T" record still advances nextIndex above, so the numbering of the records
                    // after it is unaffected.
                    if (name == "T") continue;
                    // Two records with the same index are rejected, since references could not
                    // tell them apart.
                    if (records.ContainsKey(index))
                        throw new InvalidDataException("Duplicate SAT record index $" +
                            index.ToString(CultureInfo.InvariantCulture) + ".");
                    records.Add(index, new SatRecord { Index = index, Name = name, Tokens = tokens });
                    // Stopping at the declared count ignores any trailing data after the last
                    // record.
                    if (header.RecordCount > 0 && records.Count == header.RecordCount) break;
                    if (token == null) break;
                }

                // A positive declared count must match exactly; zero disables the check.
                if (header.RecordCount > 0 && records.Count != header.RecordCount)
                    throw new InvalidDataException("The SAT header declares " +
                        header.RecordCount.ToString(CultureInfo.InvariantCulture) + " records, but " +
                        records.Count.ToString(CultureInfo.InvariantCulture) + " were read.");
                return new SatDocument { Header = header, Records = records };
            }

            /// <summary>
            /// The product line holds three length-prefixed strings: product id, product version,
            /// and date.
            /// </summary>
            private static void ParseProductLine(string line, SatHeader header)
            {
                int position = 0;
                header.ProductId = ReadLengthText(line, ref position);
                header.ProductVersion = ReadLengthText(line, ref position);
                header.Date = ReadLengthText(line, ref position);
            }

            /// <summary>
            /// Reads a decimal length followed by that many UTF-8 bytes. A missing length yields an
            /// empty string.
            /// </summary>
            private static string ReadLengthText(string text, ref int position)
            {
                while (position < text.Length && char.IsWhiteSpace(text[position])) ++position;
                int start = position;
                while (position < text.Length && char.IsDigit(text[position])) ++position;
                // With no digits at the current position the field is taken as empty and the
                // position is not advanced.
                if (start == position) return string.Empty;
                int byteLength = ParseInt(text.Substring(start, position - start), "header text length");
                while (position < text.Length && char.IsWhiteSpace(text[position])) ++position;
                return ReadUtf8ByteCountedText(text, ref position, byteLength,
                    "A length-prefixed SAT header string is invalid.");
            }

            /// <summary>
            /// A null separator array splits on any whitespace, and empty entries are dropped.
            /// </summary>
            private static string[] Split(string line) =>
                line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);

            private static int ParseInt(string token, string label)
            {
                if (!int.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, out int value))
                    throw new InvalidDataException("The SAT " + label + " is invalid: '" + token + "'.");
                return value;
            }

            private static double ParseDouble(string token, string label)
            {
                if (!double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ||
                    !IsFinite(value))
                    throw new InvalidDataException("The SAT " + label + " is invalid: '" + token + "'.");
                return value;
            }
        }

        private sealed class SatLexer
        {
            private readonly string text;
            private int position;

            internal SatLexer(string text) { this.text = text ?? string.Empty; }

            internal string ReadToken()
            {
                SkipWhiteSpace();
                if (position >= text.Length) return null;
                char c = text[position];
                if (c == '#' || c == '(' || c == ')' || c == '{' || c == '}')
                {
                    ++position;
                    return c.ToString();
                }
                int start = position;
                while (position < text.Length && !char.IsWhiteSpace(text[position]) &&
                       text[position] != '#' && text[position] != '(' && text[position] != ')' &&
                       text[position] != '{' && text[position] != '}')
                    ++position;
                string token = text.Substring(start, position - start);
                // For example, "@5 ab cd" yields the single token "ab cd". The byte count is in
                // UTF-8 bytes, not characters.
                if (token.Length > 1 && token[0] == '@' &&
                    int.TryParse(token.Substring(1), NumberStyles.Integer, CultureInfo.InvariantCulture, out int byteCount))
                {
                    // ACIS text strings are byte counted.
                    SkipWhiteSpace();
                    return ReadUtf8ByteCountedText(text, ref position, byteCount,
                        "A length-prefixed SAT string is invalid.");
                }
                return token;
            }

            private void SkipWhiteSpace()
            {
                while (position < text.Length && char.IsWhiteSpace(text[position])) ++position;
            }
        }

        private sealed class SatCursor
        {
            private readonly SatRecord record;
            private int position;

            /// <summary>
            /// Starts at token 0, so callers normally go through Cursor, which skips the record
            /// prefix.
            /// </summary>
            internal SatCursor(SatRecord record) { this.record = record; }
            internal SatCursor(SatRecord record, int position)
            {
                // A position equal to the token count is allowed and leaves a cursor with nothing
                // left to read.
                if (position < 0 || position > record.Tokens.Count)
                    throw Error(record, "The SAT cursor position is invalid.");
                this.record = record;
                this.position = position;
            }

            internal bool HasMore => position < record.Tokens.Count;
            internal int Position => position;

            internal string ReadToken(string label)
            {
                if (!HasMore) throw Error(record, "Missing " + label + ".");
                return record.Tokens[position++];
            }

            internal void Expect(string expected, string label)
            {
                string token = ReadToken(label);
                if (token != expected) throw Error(record, "Expected '" + expected + "' for " + label + ", found '" + token + "'.");
            }

            internal int ReadReference(string label)
            {
                string token = ReadToken(label);
                if (!TryParseReference(token, out int value)) throw Error(record, "Invalid " + label + " reference '" + token + "'.");
                return value;
            }

            /// <summary>
            /// "$12" gives 12 and "$-1" gives −1, which callers treat as a null reference. A bare
            /// "$" or a non-$ token fails and leaves value at −1.
            /// </summary>
            internal static bool TryParseReference(string token, out int value)
            {
                value = -1;
                return token != null && token.Length > 1 && token[0] == '$' &&
                    int.TryParse(token.Substring(1), NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
            }

            internal int ReadInteger(string label)
            {
                string token = ReadToken(label);
                if (!int.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, out int value))
                    throw Error(record, "Invalid " + label + " '" + token + "'.");
                return value;
            }

            internal double ReadDouble(string label)
            {
                string token = ReadToken(label);
                if (!double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ||
                    !IsFinite(value))
                    throw Error(record, "Invalid " + label + " '" + token + "'.");
                return value;
            }

            /// <summary>
            /// Point coordinates are multiplied by the given scale, while vectors below stay
            /// unscaled because they are directions.
            /// </summary>
            internal GeoPoint ReadPoint(double scale, string label) =>
                new GeoPoint(ReadDouble(label + " x") * scale,
                    ReadDouble(label + " y") * scale,
                    ReadDouble(label + " z") * scale);

            internal GeoVector ReadVector(string label) =>
                new GeoVector(ReadDouble(label + " x"), ReadDouble(label + " y"), ReadDouble(label + " z"));

            /// <summary>
            /// Each bound is "F" followed by a value, or "I" for infinite. For example, "F 0 I"
            /// gives [0, +∞). Finite values are multiplied by the scale.
            /// </summary>
            internal SatInterval ReadInterval(double scale, string label)
            {
                string lowerType = ReadToken(label + " lower bound type");
                bool lowerFinite = lowerType == "F";
                if (!lowerFinite && lowerType != "I") throw Error(record, "Invalid " + label + " lower bound type '" + lowerType + "'.");
                double lower = lowerFinite ? ReadDouble(label + " lower bound") * scale : double.NegativeInfinity;
                string upperType = ReadToken(label + " upper bound type");
                bool upperFinite = upperType == "F";
                if (!upperFinite && upperType != "I") throw Error(record, "Invalid " + label + " upper bound type '" + upperType + "'.");
                double upper = upperFinite ? ReadDouble(label + " upper bound") * scale : double.PositiveInfinity;
                return new SatInterval(lowerFinite, lower, upperFinite, upper);
            }
        }

        private readonly struct SatInterval
        {
            internal SatInterval(bool lowerFinite, double lower, bool upperFinite, double upper)
            {
                LowerFinite = lowerFinite; Lower = lower; UpperFinite = upperFinite; Upper = upper;
            }

            internal bool LowerFinite { get; }
            internal double Lower { get; }
            internal bool UpperFinite { get; }
            internal double Upper { get; }
        }

        /// <summary>
        /// Chooses the record prefix that Cursor skips: entities have only attribute and history
        /// fields, while topology and geometry records also carry an identity reference.
        /// </summary>
        private enum SatRecordKind { Entity, Topology, Geometry }
        /// <summary>
        /// Kinds of subtype table slots; a ref must land on a slot of the kind it expects.
        /// </summary>
        private enum SubtypeKind { Surface, Curve, Pcurve }

        /// <summary>
        /// Millimetre conversion uses the header's model-unit scale. When coordinates are
        /// preserved, the factor is 1, so lengths stay in model units.
        /// </summary>
        private double CoordinateScale => preserveModelCoordinates ? 1d : (document?.Header?.Scale ?? 1d);
        /// <summary>
        /// Example: resabs 1e-6 with a scale of 25.4 gives a precision of 2.54e-5 mm. The value is
        /// never below Precision.eps.
        /// </summary>
        private double PrecisionValue
        {
            get
            {
                // SAT's resabs is given in ACIS model units, so it is scaled like the
                // imported coordinates.
                double configured = Math.Abs(document.Header.AbsoluteResolution * CoordinateScale);
                // A missing or zero resolution falls back to Precision.eps instead of producing a
                // zero tolerance.
                if (!IsFinite(configured) || configured <= 0d) configured = Precision.eps;
                return Math.Max(Precision.eps, configured);
            }
        }

        /// <summary>
        /// Every record starts with an attribute reference. A history id follows after version 6.0,
        /// and topology and geometry records also carry an identity reference then. Getting this
        /// prefix wrong misaligns every later field.
        /// </summary>
        private SatCursor Cursor(SatRecord record, SatRecordKind kind)
        {
            // After this prefix the cursor points at the record's first own field. Every builder
            // depends on that alignment.
            SatCursor cursor = new SatCursor(record);
            cursor.ReadReference("attribute");
            if (document.Header.VersionCode > 600) cursor.ReadInteger("history id");
            // Topology and geometry records carry a record identity only after version 6.0.
            if ((kind == SatRecordKind.Topology || kind == SatRecordKind.Geometry) &&
                document.Header.VersionCode > 600)
                cursor.ReadReference("record identity");
            return cursor;
        }

        /// <summary>
        /// Resolves a reference to a record, optionally checking its base name. Errors are
        /// attributed to the owner record, since the referenced one may not exist.
        /// </summary>
        private SatRecord Record(int reference, string expectedName = null, SatRecord owner = null)
        {
            if (reference < 0) throw Error(owner, "A required SAT reference is null.");
            if (!document.Records.TryGetValue(reference, out SatRecord result))
                throw Error(owner, "SAT reference $" + reference.ToString(CultureInfo.InvariantCulture) + " does not exist.");
            if (expectedName != null && BaseRecordName(result.Name) != expectedName)
                throw Error(owner, "SAT reference $" + reference.ToString(CultureInfo.InvariantCulture) +
                    " must refer to '" + expectedName + "', but refers to '" + result.Name + "'.");
            return result;
        }

        /// <summary>
        /// Derived names such as "tvertex-vertex" map to their base type. The "coedge" check comes
        /// first so a coedge never matches the "-edge" suffix.
        /// </summary>
        private static string BaseRecordName(string name)
        {
            // Names without a matching suffix are returned unchanged, so "edge" maps to "edge" and
            // "face" to "face".
            if (name == null) return string.Empty;
            if (name.EndsWith("-coedge", StringComparison.Ordinal)) return "coedge";
            if (name.EndsWith("-edge", StringComparison.Ordinal) && name != "coedge") return "edge";
            if (name.EndsWith("-vertex", StringComparison.Ordinal)) return "vertex";
            return name;
        }

        /// <summary>
        /// Rejects non-finite or near-zero vectors before normalizing, so a zero direction cannot
        /// become NaN.
        /// </summary>
        private static GeoVector Normalized(GeoVector vector, SatRecord record, string label)
        {
            if (!IsFinite(vector.x) || !IsFinite(vector.y) || !IsFinite(vector.z) || vector.Length <= 1e-15)
                throw Error(record, "The " + label + " is invalid.");
            return vector.Normalized;
        }

        /// <summary>
        /// Removes the normal component and then normalises. A vector parallel to the normal leaves
        /// nothing and throws.
        /// </summary>
        private static GeoVector Orthogonalized(GeoVector vector, GeoVector normal, SatRecord record, string label)
        {
            // The * operator is a dot product here. For example, vector (1,0,1) with normal
            // (0,0,1) leaves (1,0,0).
            GeoVector normalized = vector - (vector * normal) * normal;
            return Normalized(normalized, record, label);
        }

        private static bool IsFinite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);

        /// <summary>
        /// Used for record names that no builder handles. The message states that the geometry was
        /// neither approximated nor dropped.
        /// </summary>
        private static InvalidDataException Unsupported(SatRecord record, string role) =>
            Error(record, "Unsupported SAT " + role + " entity '" + record.Name +
                "'. The importer did not approximate or discard this geometry.");

        /// <summary>
        /// With a record the message reads like "SAT record $12 (face): ..."; without one the
        /// message is used as is.
        /// </summary>
        private static InvalidDataException Error(SatRecord record, string message)
        {
            if (record == null) return new InvalidDataException(message);
            return new InvalidDataException("SAT record $" + record.Index.ToString(CultureInfo.InvariantCulture) +
                " (" + record.Name + "): " + message);
        }

        /// <summary>
        /// Counts UTF-8 bytes, not chars, and keeps surrogate pairs together. Example: "é" is one
        /// char but two bytes, so a count of 3 for "éa" consumes both chars. The text must end
        /// exactly on the byte count; splitting a multi-byte character or running out of input
        /// throws.
        /// </summary>
        private static string ReadUtf8ByteCountedText(string text, ref int position,
            int byteCount, string errorMessage)
        {
            if (byteCount < 0 || position < 0 || position > text.Length)
                throw new InvalidDataException(errorMessage);

            int start = position;
            int byteTotal = 0;
            while (position < text.Length && byteTotal < byteCount)
            {
                int elementLength = 1;
                // A high surrogate followed by a low surrogate is measured as one four-byte unit;
                // a lone surrogate is measured by itself.
                if (char.IsHighSurrogate(text[position]) && position + 1 < text.Length &&
                    char.IsLowSurrogate(text[position + 1]))
                    elementLength = 2;
                int elementBytes = Encoding.UTF8.GetByteCount(text.AsSpan(position, elementLength));
                if (byteTotal + elementBytes > byteCount)
                    throw new InvalidDataException(errorMessage);
                byteTotal += elementBytes;
                position += elementLength;
            }

            // Reaching the end of the text before the count is used up also fails here.
            if (byteTotal != byteCount)
                throw new InvalidDataException(errorMessage);
            return text.Substring(start, position - start);
        }
    }
}

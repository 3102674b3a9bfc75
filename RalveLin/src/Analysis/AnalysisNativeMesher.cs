/*
 * Meshes a 2D outline or a 3D BREP/STEP solid by loading nglib.dll from a given folder, calling
 * its exports through delegates, saving the mesh as mesh.vol beside the geometry and reading that
 * file back into an AnalysisMesh. Generate runs the native sequence: init, build a parameter
 * block, set the size, load the geometry, mesh, then save. ReadVolume parses the text sections and
 * hands points, elements and boundaries to the conversion helpers. The native load and save calls
 * take bare file names, so Generate points the current directory at the geometry's folder for the
 * run and restores it afterwards.
 */
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Runtime.Intrinsics.X86;
using System.IO;
using Path = System.IO.Path;

namespace RalveLin.Analysis;
public static class AnalysisNativeMesher
{
    /// <summary>
    /// SetLastError lets Generate report Marshal.GetLastWin32Error when the load returns a zero
    /// handle.
    /// </summary>
    [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Unicode)]
    private static extern nint LoadLibraryEx(string path, nint reserved, uint flags);

    /// <summary>
    /// Same as the full overload with pairRectangles set to true.
    /// </summary>
    public static AnalysisMesh Generate(
        string geometryPath, int dimension, double size, string nativeDirectory, IReadOnlyList<AnalysisRefinement2D> refinements = null)
        => Generate(geometryPath, dimension, size, nativeDirectory, refinements, true);

    public static AnalysisMesh Generate(
        string geometryPath, int dimension, double size, string nativeDirectory, IReadOnlyList<AnalysisRefinement2D> refinements,
        bool pairRectangles)
    {
        // The AVX2 and 64-bit check runs before any native code is loaded.
        if (!Environment.Is64BitProcess || !Avx2.IsSupported)
            throw new PlatformNotSupportedException("このメッシャーはAVX2対応の64bit CPUを必要とします。");
        if (dimension is not (2 or 3)) throw new ArgumentException("メッシュの次元が不正です。");
        // NaN, infinities, zero and negative sizes are rejected before they can reach the native
        // parameter block.
        if (!double.IsFinite(size) || size <= 0) throw new ArgumentException("メッシュ寸法は0より大きい数値にしてください。");
        var state = default(MesherState);
        string nativePath = Path.Combine(nativeDirectory, "nglib.dll");
        state.library = LoadLibraryEx(nativePath, 0, 0x00001100);
        if (state.library == 0) throw new IOException("解析用メッシャーを読み込めません。AnalysisNativeフォルダーを確認してください。エラー=" + Marshal.GetLastWin32Error());
        // Export throws if a symbol is absent, so a DLL without the expected exports fails here
        // before any memory is allocated.
        Export<Init>("?Ng_Init@nglib@@YAXXZ", ref state)();
        // Unmanaged block handed to the native parameter constructor; it is freed in the finally
        // block on both success and failure.
        nint parameters = Marshal.AllocHGlobal(256);
        geometryPath = Path.GetFullPath(geometryPath);
        string originalDirectory = Directory.GetCurrentDirectory();
        state.elapsed = Stopwatch.StartNew();
        try
        {
            // Geometry load and Ng_SaveMesh receive only file names, so they resolve against this
            // directory; without the switch they would read and write in whatever folder was
            // current before.
            Directory.SetCurrentDirectory(Path.GetDirectoryName(geometryPath)!);
            Export<Construct>("??0Ng_Meshing_Parameters@nglib@@QEAA@XZ", ref state)(parameters);
            // Runs after the constructor has filled the block, so the size written at byte offset
            // 8 overrides the constructed value rather than being overwritten by it.
            Marshal.Copy(new[] { size }, 0, parameters + 8, 1);
            int result;
            nint mesh;
            if (dimension == 2)
            {
                var load = Export<LoadGeometry>("?Ng_LoadGeometry_2D@nglib@@YAPEAPEAXPEBD@Z", ref state);
                nint geometry = load(Path.GetFileName(geometryPath));
                if (geometry == 0) throw new InvalidDataException("2次元の輪郭を読み込めませんでした。");
                var generate = Export<Mesh2D>("?Ng_GenerateMesh_2D@nglib@@YA?AW4Ng_Result@1@PEAPEAXPEAPEAPEAXPEAVNg_Meshing_Parameters@1@@Z", ref state);
                result = generate(geometry, out mesh, parameters);
            }
            else
            {
                Report("3D形状を読み込んでいます", ref state);
                // A .brep extension, in any letter case, selects the BREP loader; every other
                // extension goes to the STEP loader.
                string symbol = Path.GetExtension(geometryPath).Equals(".brep", StringComparison.OrdinalIgnoreCase)
                    ? "?Ng_OCC_Load_BREP@nglib@@YAPEAPEAXPEBD@Z" : "?Ng_OCC_Load_STEP@nglib@@YAPEAPEAXPEBD@Z";
                var load = Export<LoadGeometry>(symbol, ref state);
                nint geometry = load(Path.GetFileName(geometryPath));
                if (geometry == 0) throw new InvalidDataException("ソリッドを読み込めませんでした。");
                // The 3D path creates an empty mesh and fills it step by step: local sizes, edges,
                // surface, volume. Each step runs only while the previous result is 0.
                mesh = Export<NewMesh>("?Ng_NewMesh@nglib@@YAPEAPEAXXZ", ref state)();
                Report("曲率に合わせたメッシュ寸法を準備しています", ref state);
                var setSizes = Export<OccMesh>(
                    "?Ng_OCC_SetLocalMeshSize@nglib@@YA?AW4Ng_Result@1@PEAPEAX0PEAVNg_Meshing_Parameters@1@@Z", ref state);
                result = setSizes(geometry, mesh, parameters);
                if (result == 0)
                {
                    Report("3Dの辺を分割しています", ref state);
                    var generateEdges = Export<OccMesh>(
                        "?Ng_OCC_GenerateEdgeMesh@nglib@@YA?AW4Ng_Result@1@PEAPEAX0PEAVNg_Meshing_Parameters@1@@Z", ref state);
                    result = generateEdges(geometry, mesh, parameters);
                }
                if (result == 0)
                {
                    Report("表面メッシュを作成しています", ref state);
                    var countPoints = Export<MeshCount>("?Ng_GetNP@nglib@@YAHPEAPEAX@Z", ref state);
                    int pointsBeforeSurface = countPoints(mesh);
                    var generateSurface = Export<OccMesh>(
                        "?Ng_OCC_GenerateSurfaceMesh@nglib@@YA?AW4Ng_Result@1@PEAPEAX0PEAVNg_Meshing_Parameters@1@@Z", ref state);
                    result = generateSurface(geometry, mesh, parameters);
                    // A surface result of -1 still counts as success when the step added no points
                    // and the mesh already holds surface elements. For example, 120 points before
                    // and 120 after with 400 surface elements turns -1 into 0.
                    if (result == -1 && countPoints(mesh) <= pointsBeforeSurface
                        && Export<MeshCount>("?Ng_GetNSE@nglib@@YAHPEAPEAX@Z", ref state)(mesh) > 0) result = 0;
                }
                if (result == 0)
                {
                    Report("内部の四面体メッシュを作成しています", ref state);
                    var volume = Export<VolumeMesh>("?Ng_GenerateVolumeMesh@nglib@@YA?AW4Ng_Result@1@PEAPEAXPEAVNg_Meshing_Parameters@1@@Z", ref state);
                    result = volume(mesh, parameters);
                }
            }
            // Any nonzero code or a zero mesh handle aborts here, and the code is appended to the
            // message.
            if (result != 0 || mesh == 0) throw new InvalidDataException("メッシュを作成できませんでした。境界の閉じ方や寸法を確認してください。コード=" + result);
            string path = Path.Combine(Path.GetDirectoryName(geometryPath)!, "mesh.vol");
            // Written by file name into the current directory, which equals the folder that path
            // names.
            Export<SaveMesh>("?Ng_SaveMesh@nglib@@YAXPEAPEAXPEBD@Z", ref state)(mesh, "mesh.vol");
            if (dimension == 3) Report("四面体に中間節点を追加しています", ref state);
            var converted = ReadVolume(path, dimension, refinements, pairRectangles);
            // Degrees of freedom are points times dimension, computed in long so large counts
            // cannot overflow. For example, 40,000 points in 3D give 120,000.
            long dimensionCount = (long)converted.Points.Length * dimension;
            if (dimensionCount > converted.MaximumDegreesOfFreedom)
                throw new InvalidOperationException("生成メッシュの自由度が上限を超えました。メッシュ寸法を大きくしてください。");
            return converted;
        }
        finally
        {
            // The current directory is restored even when a native step or the read-back throws.
            Marshal.FreeHGlobal(parameters);
            Directory.SetCurrentDirectory(originalDirectory);
        }
    }
    /// <summary>
    /// Same as the full overload with pairRectangles set to true.
    /// </summary>
    public static AnalysisMesh ReadVolume(string path, int dimension, IReadOnlyList<AnalysisRefinement2D> refinements = null)
        => ReadVolume(path, dimension, refinements, true);

    /// <summary>
    /// Parses a mesh.vol text file into an AnalysisMesh: 3D gets tetrahedra, surface-triangle
    /// boundaries and body ids; 2D gets triangles with edge-segment boundaries. Node indices in the
    /// file are 1-based and are shifted to 0-based throughout.
    /// </summary>
    public static AnalysisMesh ReadVolume(
        string path, int dimension, IReadOnlyList<AnalysisRefinement2D> refinements, bool pairRectangles)
    {
        // Text after '#' is dropped and blank lines removed, so section names can be found by
        // exact whole-line match.
        var lines = File.ReadLines(path).Select(s => s.Split('#')[0].Trim()).Where(s => s.Length > 0).ToArray();
        string[][] Section(string name)
        {
            // A missing section yields an empty array rather than an error. A count outside 0 to
            // 1,000,000, or one that runs past the end of the file, throws.
            int start = Array.IndexOf(lines, name); if (start < 0) return Array.Empty<string[]>();
            int count = int.Parse(lines[start + 1], CultureInfo.InvariantCulture);
            if (count < 0 || count > 1_000_000 || start + 2 + count > lines.Length) throw new InvalidDataException("メッシュが大きすぎるか、データが不正です。");
            return lines.Skip(start + 2).Take(count).Select(s => s.Split(default(char[]), StringSplitOptions.RemoveEmptyEntries)).ToArray();
        }
        // Only the first three values of each point row are kept as coordinates.
        var points = Section("points").Select(a => a.Take(3).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray()).ToArray();
        var surface = Section("surfaceelements"); if (surface.Length == 0) surface = Section("surfaceelementsuv");
        // Column 4 holds the node count n, and each row keeps its first 5 + n values. For example,
        // the row "1 2 0 0 3 7 8 9" keeps all eight values, with nodes 7, 8 and 9.
        var table = surface.Select(a => a.Take(5 + int.Parse(a[4], CultureInfo.InvariantCulture)).Select(v => int.Parse(v, CultureInfo.InvariantCulture)).ToArray()).ToArray();
        var elements = new List<int[]>(); var boundaries = new List<AnalysisBoundary>(); var bodies = new List<int>();
        AnalysisMesh result;
        if (dimension == 3)
        {
            foreach (var row in Section("volumeelements"))
            {
                var e = row.Select(v => int.Parse(v, CultureInfo.InvariantCulture)).ToArray();
                // Column 0 is the body id and column 1 must be 4. Columns 2 to 5 become the
                // tetrahedron's nodes.
                if (e[1] != 4) throw new InvalidDataException("四面体以外の入力要素です。"); elements.Add(e.Skip(2).Take(4).Select(i => i - 1).ToArray()); bodies.Add(e[0]);
            }
            foreach (var f in table)
            {
                // Each 3D surface row must be a triangle; its column 1 becomes the boundary group.
                if (f[4] != 3) throw new InvalidDataException("表面三角形の形式が不正です。");
                boundaries.Add(new AnalysisBoundary { Group = f[1], Nodes = f.Skip(5).Take(3).Select(i => i - 1).ToArray() });
            }
        }
        else
        {
            foreach (var f in table)
            {
                if (f[4] != 3) throw new InvalidDataException("三角形の形式が不正です。");
                elements.Add(f.Skip(5).Take(3).Select(i => i - 1).ToArray());
            }
            // edgesegmentsgi3 rows take their group indirectly: column 6 indexes edgedescriptors,
            // whose first value is the group. Ends come from columns 0 and 1.
            var edges = Section("edgesegmentsgi3");
            if (edges.Length > 0)
            {
                var descriptors = Section("edgedescriptors");
                foreach (var row in edges)
                {
                    int descriptor = int.Parse(row[6], CultureInfo.InvariantCulture);
                    if (descriptor < 0 || descriptor >= descriptors.Length) throw new InvalidDataException("境界記述子が不正です。");
                    boundaries.Add(new AnalysisBoundary
                    {
                        Group = int.Parse(descriptors[descriptor][0], CultureInfo.InvariantCulture),
                        Nodes = new[] { int.Parse(row[0], CultureInfo.InvariantCulture) - 1, int.Parse(row[1], CultureInfo.InvariantCulture) - 1 }
                    });
                }
            }
            else
            {
                // Without gi3 data, gi2 or plain edge segments are used, with the group in column
                // 0 and the ends in columns 2 and 3.
                var newer = Section("edgesegmentsgi2"); if (newer.Length == 0) newer = Section("edgesegments");
                foreach (var row in newer) boundaries.Add(new AnalysisBoundary { Group = int.Parse(row[0], CultureInfo.InvariantCulture), Nodes = new[] { int.Parse(row[2], CultureInfo.InvariantCulture) - 1, int.Parse(row[3], CultureInfo.InvariantCulture) - 1 } });
            }
        }
        if (elements.Count == 0 || boundaries.Count == 0) throw new InvalidDataException("要素または境界が作成されませんでした。");
        // More than 150,000 elements is rejected before any conversion.
        if (elements.Count > 150000) throw new InvalidDataException("初期メッシュが15万要素を超えました。メッシュ寸法を大きくしてください。");
        // Local refinements apply only in 2D; they replace points, cells and boundaries before
        // conversion.
        if (dimension == 2 && refinements != null && refinements.Count > 0)
        {
            var refined = AnalysisMeshRefinement.Refine(points, elements.ToArray(), boundaries.ToArray(), refinements);
            return AnalysisMeshConversion.Convert(2, refined.Input, refined.Cells, refined.Boundary, pairRectangles);
        }
        if (dimension != 3) return AnalysisMeshConversion.Convert(dimension, points, elements.ToArray(), boundaries.ToArray(), pairRectangles);
        // 3D conversion and feature handling follow; body ids line up with the elements list by
        // position.
        result = AnalysisTetrahedron.Convert(points, elements.ToArray(), boundaries.ToArray());
        result.ElementBodies = bodies.ToArray();
        var featureLines = Section("edgesegmentsgi3");
        var featureDescriptors = Section("edgedescriptors");
        if (featureLines.Length > 0 && featureDescriptors.Length > 0)
        {
            // Each CAD edge segment must match a surface edge that has a midpoint node. The
            // boundary gets three nodes: both ends plus that midpoint.
            var midpointByNodes = AnalysisMeshFeatures.SurfaceMidpoints(result);
            var converted = new List<AnalysisBoundary>();
            var seen = new HashSet<(int, int, int)>();
            foreach (var row in featureLines)
            {
                int first = int.Parse(row[0], CultureInfo.InvariantCulture) - 1;
                int second = int.Parse(row[1], CultureInfo.InvariantCulture) - 1;
                int descriptor = int.Parse(row[6], CultureInfo.InvariantCulture);
                if (descriptor < 0 || descriptor >= featureDescriptors.Length) throw new InvalidDataException("稜線記述子が不正です。");
                int group = int.Parse(featureDescriptors[descriptor][0], CultureInfo.InvariantCulture);
                var key = AnalysisMeshFeatures.Key(first, second);
                if (!midpointByNodes.TryGetValue(key, out int middle))
                    throw new InvalidDataException("稜線と表面メッシュが接続していません。");
                // Duplicates are dropped per group and unordered node pair, so the same edge in
                // two groups is kept twice.
                if (seen.Add((group, key.Item1, key.Item2)))
                    converted.Add(new AnalysisBoundary { Group = group, Nodes = new[] { first, second, middle } });
            }
            result.EdgeBoundaries = converted.ToArray();
            // Vertex nodes take column 0 of pointelements, made 0-based, deduplicated and sorted.
            result.VertexNodes = Section("pointelements").Select(row => int.Parse(row[0], CultureInfo.InvariantCulture) - 1).Distinct().OrderBy(i => i).ToArray();
            result.FeaturesFromCad = true;
            result.Validate();
        }
        else
        {
            // Without both CAD edge data and descriptors, features are derived from the mesh
            // itself.
            AnalysisMeshFeatures.Ensure(result);
        }
        return result;
    }
    /// <summary>
    /// Resolves a named export from the loaded library and wraps it as a delegate of type T;
    /// GetExport throws if the name is missing.
    /// </summary>
    private static T Export<T>(string symbol, ref MesherState state) where T : Delegate
        => Marshal.GetDelegateForFunctionPointer<T>(NativeLibrary.GetExport(state.library, symbol));
    /// <summary>
    /// Progress goes to standard output as a line starting with "PROGRESS", followed by the elapsed
    /// seconds to one decimal place.
    /// </summary>
    private static void Report(string text, ref MesherState state)
        => Console.WriteLine($"PROGRESS {text}（{state.elapsed.Elapsed.TotalSeconds:F1}秒）");
    /// <summary>
    /// Carries the library handle and stopwatch that Export and Report read; it is passed by ref.
    /// </summary>
    private struct MesherState
    {
        public nint library;
        public System.Diagnostics.Stopwatch elapsed;
    }
    /// <summary>
    /// Native signatures use cdecl, and file-name strings are marshalled as LPStr.
    /// </summary>
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate void Init();
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate void Construct(nint p);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate nint LoadGeometry([MarshalAs(UnmanagedType.LPStr)] string file);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate int Mesh2D(nint geometry, out nint mesh, nint parameters);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate nint NewMesh();
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate int OccMesh(nint geometry, nint mesh, nint parameters);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate int MeshCount(nint mesh);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate int VolumeMesh(nint mesh, nint parameters);
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)] private delegate void SaveMesh(nint mesh, [MarshalAs(UnmanagedType.LPStr)] string file);
}

/*
 * Serves operation schemas and a capability summary, and turns analysis and assembly requests into
 * solver calls whose results come back as JSON. Schema requests find an operation by name and
 * describe its parameter record through ParameterSchema. Incoming parameters pass ValidateRequired
 * before deserialization, so both walk the same widest constructor of each record. AssemblyWorker
 * routes assembly requests by operation name: contacts and mesh call the worker process with
 * checked settings, and solve builds a problem through NativeProblem before SolveAnalysis runs it.
 * Every analysis path waits synchronously, uses an 1800-second settings timeout and ignores any
 * caller token.
 */
namespace CyneVia.Automation;

using CyneVia.Api;
using System.Text.Json;

/// <summary>
/// ローカルGUI(RalveLin)に接続し、公開APIを専用UIスレッドへディスパッチする。
/// App層やViewmodel内部型は返さず、CyneVia.Apiのデータだけを返す。
/// </summary>
public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi,
    ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
    /// <summary>
    /// Fails with unsupported_operation when no operation has this name; SingleOrDefault throws
    /// InvalidOperationException instead if two operations share it. The schema is built from the
    /// WithPermission result, the same form the capability list reports.
    /// </summary>
    public Task<OperationSchema> GetOperationSchemaAsync(string operation, CancellationToken cancellationToken = default)
        => Dispatch(() =>
        {
            var info = AllOperations.SingleOrDefault(o => o.Name == operation)
                ?? throw new CadApiException("unsupported_operation", "Unknown operation.");
            info = WithPermission(info);
            // The parameter type is found by name in the API assembly's CyneVia.Api namespace. If
            // ParameterType names a type that does not exist there, the null-forgiving operator
            // hides a null that fails inside ParameterSchema.
            Type type = typeof(ICadAutomationApi).Assembly.GetType($"CyneVia.Api.{info.ParameterType}")!;
            // ParameterSchema returns anonymous objects, and SerializeToElement turns them into a
            // JsonElement carried inside the OperationSchema.
            return new OperationSchema(info, JsonSerializer.SerializeToElement(ParameterSchema(type), LocalProtocol.Json));
        }, cancellationToken);

    /// <summary>
    /// Lists every operation with WithPermission applied, along with the usage notes, license and
    /// file-format details, and the input method names. nameof keeps those names in step with the
    /// methods if they are renamed.
    /// </summary>
    public Task<CapabilityInfo> GetCapabilitiesAsync(CancellationToken cancellationToken = default)
        => Dispatch(() => new CapabilityInfo(1, 8, "WCS", "mm",
            AllOperations.Select(WithPermission).ToArray(),
            new[] { "形状操作はモデル空間、layout.*は紙面を対象とします。", "面・エッジ参照は図面リビジョンが変わると失効します。",
                "内部型や任意のプロパティを反射で変更するAPIは公開しません。",
                "MCP is available in Free; unavailable licensed operations cannot be executed through MCP or DLL APIs.",
                "製図ルール: R・穴数・長穴・面取り等の注記は、独立した文字と線ではなく、原則として文字付き引き出し線を使用します。円・円弧の位置やピッチを示す寸法は、意図に応じて正確な中心を基準とし、同じ数値になる接点で代用しません。必要に応じ中心マーク・中心線を付けます。全長・接線・端面基準の寸法は図面の指定に従い、ユーザーが現状維持を指定した寸法は変更しません。",
                " Drafting rules: prefer native text leaders for feature notes (R, hole counts, slots, chamfers) instead of separate Text and Line objects. Use layout.annotations with explicit text, anchor and landing points. Dimension circle/arc location or pitch from exact geometric centers when that is the intended dimension; do not substitute tangent endpoints merely because the resulting projected number is identical. Use center marks/centerlines where helpful. Overall, tangent and edge dimensions remain appropriate when specified. Respect the source drawing and explicit user instructions, including requests to preserve an existing dimension. Use measured native dimensions, preserve view scale, and inspect the rendered layout with view.capture." })
        { License = new LicenseCapabilities(CurrentPlanProvider(),
            PermissionEvaluator("customization"), true, "bundled_sample_only"),
          FileFormats = DescribeFileFormats(),
          InputMethods = new[] { nameof(StartInputAsync), nameof(GetInputAsync), nameof(CancelInputAsync), nameof(UpdateInputPreviewAsync), nameof(SelectRegionAsync), nameof(CadInputExtensions.GetPointAsync), nameof(CadInputExtensions.GetCornerAsync),
            nameof(CadInputExtensions.GetDistanceAsync), nameof(CadInputExtensions.GetAngleAsync), nameof(CadInputExtensions.GetIntegerAsync), nameof(CadInputExtensions.GetDoubleAsync), nameof(CadInputExtensions.GetStringAsync), nameof(CadInputExtensions.GetKeywordsAsync),
            nameof(CadInputExtensions.GetEntityAsync), nameof(CadInputExtensions.GetSubentityAsync), nameof(GetSelectionAsync), nameof(CadInputExtensions.DragAsync) } }, cancellationToken);

    /// <summary>
    /// Each view is cast to RalveLin.IView to reach its projection, and its visible layers are
    /// found by testing every layer in the project's list against the view's layer checks. Schedule
    /// positions are grouped by drive, so each schedule reports one motion entry per drive, with
    /// that drive's segments in their original order.
    /// </summary>
    private object InspectAnimations() => new
    {
        Views = AnimationViews().Select(v => new
        {
            v.Name, RepeatMode = v.RepeatMode.ToString(), v.RepeatCount, v.Speed,
            v.IsRunning, v.IsPaused,
            Projection = ToPoint(((RalveLin.IView)v).Projection.Direction),
            DrawingPlaneYAxis = ToPoint(((RalveLin.IView)v).Projection.DrawingPlane.DirectionY),
            VisibleLayers = project.LayerList.Cast<RalveLin.Attribute.Layer>()
                .Where(l => v.VisibleLayers.IsLayerChecked(l)).Select(l => l.Name).ToArray()
        }).ToArray(),
        Drives = model.AllDrives.Select(DescribeDrive).ToArray(),
        Schedules = model.AllSchedules.Select(s => new
        {
            s.Name, s.EndTime,
            Motions = s.GetPositions().GroupBy(k => k.Drive).Select(g => new
            {
                DriveName = g.Key.Name,
                Segments = g.Select(k => new { Start = k.StartTime, End = k.EndTime, Key = k.IsKeyFrame }).ToArray()
            }).ToArray()
        }).ToArray()
    };

    /// <summary>
    /// Copies every material field one to one. It is used for the single problem material and for
    /// each body material in assembly solves.
    /// </summary>
    private static RalveLin.Analysis.AnalysisMaterial NativeMaterial(AnalysisMaterialData a) =>
        new() { Name = a.Name, YoungModulus = a.YoungModulus, PoissonRatio = a.PoissonRatio,
            Density = a.Density, Conductivity = a.Conductivity, SpecificHeat = a.SpecificHeat,
            ExpansionMicro = a.ExpansionMicro };

    /// <summary>
    /// Shared by mesh boundaries, edge boundaries and assembly body surfaces.
    /// </summary>
    private static RalveLin.Analysis.AnalysisBoundary NativeBoundary(AnalysisBoundaryData b) =>
        new() { Group = b.Group, Body = b.Body, Nodes = b.Nodes };

    private static WorkspaceResult SolveAnalysis(RalveLin.Analysis.AnalysisProblem problem)
    {
        // Runs with CancellationToken.None, so a caller cannot cancel the solve through a token.
        var result = RalveLin.Analysis.AnalysisSolver.Solve(problem, CancellationToken.None);
        // No geometry objects or strings are returned. The scalar summary sits under Result, and
        // the per-node, per-element and thermal arrays sit beside it, so callers read everything
        // from the JSON payload.
        return new(Array.Empty<RalveLin.GeoObject.IGeoObject>(), Array.Empty<string>(),
            JsonSerializer.SerializeToElement(new
            {
                Result = new
                {
                    Kind = result.Kind,
                    Summary = result.Summary,
                    RelativeResidual = result.RelativeResidual,
                    Iterations = result.Iterations,
                    Seconds = result.Seconds,
                    Reaction = result.Reaction,
                },
                Values = result.Values,
                ElementValues = result.ElementValues,
                NodeReactions = result.NodeReactions,
                ElementStrains = result.ElementStrains,
                EquivalentStrains = result.EquivalentStrains,
                ThermalFrames = result.ThermalFrames,
            }, LocalProtocol.Json));
    }

    /// <summary>
    /// Checks the request's size and required parts, then copies it into the solver's problem type.
    /// Optional arrays are replaced by empty arrays, so those fields are not null on the native
    /// problem.
    /// </summary>
    private static RalveLin.Analysis.AnalysisProblem NativeProblem(AnalysisSolveParameters p)
    {
        var m = p.Mesh;
        // The caps are 100,000 points, 100,000 elements, 200,000 boundaries and 10,000 conditions.
        // A null mesh, material, point, element, boundary or condition list fails here with the
        // same message. EdgeBoundaries and VertexNodes may be null and have no cap.
        if (m is null || p.Material is null || m.Points is null || m.Elements is null || m.Boundaries is null ||
            m.Points.Length > 100_000 || m.Elements.Length > 100_000 || m.Boundaries.Length > 200_000 ||
            p.Conditions is null || p.Conditions.Length > 10_000) throw Invalid("Analysis input limit exceeded.");
        // Thickness, plane strain and thermal timing pass through unchanged. The timeout is fixed
        // at 1800 seconds (30 minutes) whatever the input.
        return new()
        {
            Kind = p.Kind,
            Mesh = new()
            {
                Dimension = m.Dimension,
                Points = m.Points,
                Elements = m.Elements,
                Boundaries = m.Boundaries.Select(NativeBoundary).ToArray(),
                EdgeBoundaries = (m.EdgeBoundaries ?? Array.Empty<AnalysisBoundaryData>()).Select(NativeBoundary).ToArray(),
                VertexNodes = m.VertexNodes ?? Array.Empty<int>(),
            },
            Material = NativeMaterial(p.Material),
            Settings = new()
            {
                Thickness = p.Thickness, PlaneStrain = p.PlaneStrain,
                TransientThermal = p.TransientThermal, InitialTemperature = p.InitialTemperature,
                ThermalEndTime = p.EndTime, ThermalTimeStep = p.TimeStep, ThermalOutputCount = p.OutputCount,
                TimeoutSeconds = 1800,
            },
            Conditions = p.Conditions.Select(c => new RalveLin.Analysis.AnalysisCondition
            {
                Kind = c.Kind, Group = c.Group, Node = c.Node, Target = c.Target,
                Groups = c.Groups ?? Array.Empty<int>(), NodeIds = c.NodeIds ?? Array.Empty<int>(),
                BoundaryIndices = c.BoundaryIndices ?? Array.Empty<int>(),
                X = c.X, Y = c.Y, Z = c.Z
            }).ToList(),
        };
    }

    /// <summary>
    /// Routes one of three assembly operations by exact operation string, and anything else throws
    /// unsupported_operation. The objects map from entity ids to geometry is only read.
    /// </summary>
    private static WorkspaceResult AssemblyWorker(OperationRequest r, Dictionary<string, RalveLin.GeoObject.IGeoObject> objects)
    {
        // resolve maps ids to objects in input order. For example, ["a","a"] fails because
        // Distinct gives 1 against a length of 2, ["a"," "] fails on the blank id, and an id
        // absent from objects fails with that id in the message.
        Func<string[], RalveLin.GeoObject.IGeoObject[]> resolve = ids =>
        {
            if (ids.Any(string.IsNullOrWhiteSpace) || ids.Distinct().Count() != ids.Length) throw Invalid("Missing or duplicate assembly parts.");
            return ids.Select(id => objects.TryGetValue(id, out var value) ? value : throw Invalid("Unknown assembly part: " + id)).ToArray();
        };
        if (r.Operation == "analysis.assembly.contacts")
        {
            var p = Parameters<AssemblyContactsParameters>(r);
            // Tolerance goes through Number with bounds 1e-9 and 1e9, and the settings are then
            // checked by Validate before any worker call.
            var settings = new RalveLin.Analysis.AnalysisSettings { GeometryTolerance = Number(p.Tolerance, 1e-9, 1e9), TimeoutSeconds = 1800 };
            settings.Validate();
            // GetAwaiter().GetResult() blocks until contact detection ends, so the method returns
            // a finished result. The response echoes the requested ids as Parts, together with the
            // contact count.
            var assembly = RalveLin.Analysis.AnalysisWorkerProcess.DetectContactsAsync(resolve(p.EntityIds), settings, CancellationToken.None).GetAwaiter().GetResult();
            return new(Array.Empty<RalveLin.GeoObject.IGeoObject>(), Array.Empty<string>(),
                JsonSerializer.SerializeToElement(new { Summary = new { Parts = p.EntityIds, BodyNames = assembly.BodyNames,
                    ContactCount = assembly.Contacts.Length, LengthUnit = "mm" }, Contacts = assembly.Contacts }, LocalProtocol.Json));
        }
        if (r.Operation == "analysis.assembly.mesh")
        {
            var p = Parameters<AssemblyMeshParameters>(r);
            // A null list means no exclusions. For example, [1,2,2] fails on the duplicate, [0]
            // fails because groups start at 1, and more than 10,000 entries fail.
            var excluded = p.ExcludedContactGroups ?? Array.Empty<int>();
            if (excluded.Length > 10000 || excluded.Any(g => g < 1) || excluded.Distinct().Count() != excluded.Length)
                throw Invalid("Invalid excluded contact groups.");
            var settings = new RalveLin.Analysis.AnalysisSettings
            {
                MeshSize = Number(p.MeshSize, 1e-6, 1e9),
                GeometryTolerance = Number(p.Tolerance, 1e-9, 1e9),
                ExcludedContactGroups = excluded,
                TimeoutSeconds = 1800,
            };
            settings.Validate();
            // The literal 3 asks for a three-dimensional mesh, which is the same dimension the
            // solve branch requires of its input mesh.
            var mesh = RalveLin.Analysis.AnalysisWorkerProcess
                .MeshAsync(resolve(p.EntityIds), 3, settings, CancellationToken.None).GetAwaiter().GetResult();
            // Besides the summary, the full mesh arrays, the element-to-body assignment, the
            // contacts and the body surfaces are all returned.
            return new(Array.Empty<RalveLin.GeoObject.IGeoObject>(), Array.Empty<string>(),
                JsonSerializer.SerializeToElement(new { Summary = new { mesh.Dimension, Parts = p.EntityIds, PointCount = mesh.Points.Length,
                    ElementCount = mesh.Elements.Length, LengthUnit = "mm", mesh.Origin, mesh.AxisX, mesh.AxisY },
                    mesh.Points, mesh.Elements, mesh.Boundaries, mesh.EdgeBoundaries, mesh.VertexNodes,
                    mesh.ElementBodies, mesh.BodyNames, mesh.Contacts, mesh.BodySurfaces }, LocalProtocol.Json));
        }
        if (r.Operation == "analysis.assembly.solve")
        {
            var p = Parameters<AssemblySolveParameters>(r);
            var assembly = p.Mesh;
            // A solve needs a 3D mesh with 2 to 100 bodies and exactly one non-null material per
            // body name. It also needs element body assignments, at most 10,000 contacts and at
            // most 400,000 body surface entries. For example, three body names with two materials
            // fail here.
            if (assembly?.Mesh is null || assembly.Mesh.Dimension != 3 || assembly.BodyNames is null ||
                assembly.BodyNames.Length < 2 || assembly.BodyNames.Length > 100 ||
                p.BodyMaterials is null || p.BodyMaterials.Length != assembly.BodyNames.Length ||
                p.BodyMaterials.Any(m => m is null) || assembly.ElementBodies is null ||
                assembly.Contacts is null || assembly.Contacts.Length > 10000 ||
                assembly.BodySurfaces is null || assembly.BodySurfaces.Length > 400000)
                throw Invalid("Assembly mesh and one material per body are required.");
            // NativeProblem applies its own limits and copies. The first body's material fills its
            // single material slot, thickness is passed as 1 and plane strain as false, and the
            // assembly-only fields are set on the result afterwards.
            var problem = NativeProblem(new(assembly.Mesh, p.BodyMaterials[0], p.Conditions,
                p.Kind, 1, false, p.TransientThermal, p.InitialTemperature, p.EndTime, p.TimeStep, p.OutputCount));
            problem.Mesh.ElementBodies = assembly.ElementBodies;
            problem.Mesh.BodyNames = assembly.BodyNames;
            // A contact with a null outline gets an empty one, and each contact keeps its own
            // Enabled flag.
            problem.Mesh.Contacts = assembly.Contacts.Select(c => new RalveLin.Analysis.AnalysisContact
            {
                Group = c.Group, Body1 = c.Body1, Body2 = c.Body2, Area = c.Area, Enabled = c.Enabled,
                Outline = c.Outline ?? Array.Empty<double[]>()
            }).ToArray();
            problem.Mesh.BodySurfaces = assembly.BodySurfaces.Select(NativeBoundary).ToArray();
            // Body materials are converted in input order, one per body name.
            problem.BodyMaterials = p.BodyMaterials.Select(NativeMaterial).ToArray();
            return SolveAnalysis(problem);
        }
        throw new CadApiException("unsupported_operation", "Unknown assembly operation.");
    }

    /// <summary>
    /// The raw JSON is checked against T's constructor first, so a missing field is reported by its
    /// camel-case name. A JSON null passes that check, deserializes to null for a reference type T,
    /// and then fails as missing parameters.
    /// </summary>
    private static T Parameters<T>(OperationRequest r)
    {
        ValidateRequired(r.Parameters, typeof(T));
        return JsonSerializer.Deserialize<T>(r.Parameters, StrictJson)
            ?? throw Invalid("Parameters are required.");
    }

    /// <summary>
    /// Walks the JSON and the target type together: nullable wrappers are unwrapped, and arrays
    /// check every element. Only types in the same namespace as Point3 are treated as parameter
    /// objects; anything else, such as strings and numbers, is accepted here without a check.
    /// </summary>
    private static void ValidateRequired(JsonElement value, Type type)
    {
        type = Nullable.GetUnderlyingType(type) ?? type;
        // A null value ends the walk. Whether null is allowed is decided one level up, against the
        // constructor parameter's default.
        if (value.ValueKind == JsonValueKind.Null) return;
        if (type.IsArray)
        {
            if (value.ValueKind != JsonValueKind.Array) throw Invalid("An array is required.");
            foreach (var child in value.EnumerateArray()) ValidateRequired(child, type.GetElementType()!);
            return;
        }
        if (type.Namespace != typeof(Point3).Namespace) return;
        if (value.ValueKind != JsonValueKind.Object) throw Invalid("A parameter object is required.");
        // The primary constructor is the API contract. Inherited record fields
        // (for example EqualityContract) must not become required parameters.
        var ctor = type.GetConstructors().OrderByDescending(c => c.GetParameters().Length).First();
        foreach (var parameter in ctor.GetParameters())
        {
            // Constructor parameter names are camel-cased to match JSON keys, so EntityIds becomes
            // entityIds.
            string name = JsonNamingPolicy.CamelCase.ConvertName(parameter.Name!);
            // A parameter with a default may be absent or null, while one without a default must
            // be present and non-null.
            if (!value.TryGetProperty(name, out var child)) { if (!parameter.HasDefaultValue) throw Invalid("Missing required parameter: " + name); continue; }
            if (child.ValueKind == JsonValueKind.Null && !parameter.HasDefaultValue) throw Invalid("Required parameter is null: " + name);
            ValidateRequired(child, parameter.ParameterType);
        }
    }

    /// <summary>
    /// Builds a JSON Schema description from the same widest constructor that ValidateRequired
    /// uses, so the published required list matches what validation enforces. For example, a
    /// parameter of type int? becomes {type: integer}, and one declared with a null default becomes
    /// anyOf that schema or null.
    /// </summary>
    private static object ParameterSchema(Type type)
    {
        Type? nullable = Nullable.GetUnderlyingType(type);
        if (nullable is not null) type = nullable;
        // Array schemas recurse on the element type, so double[][] becomes an array of arrays of
        // number.
        if (type.IsArray) return new { type = "array", items = ParameterSchema(type.GetElementType()!) };
        if (type == typeof(string)) return new { type = "string" };
        if (type == typeof(bool)) return new { type = "boolean" };
        if (type == typeof(int) || type == typeof(long)) return new { type = "integer" };
        if (type == typeof(double)) return new { type = "number" };
        var ctor = type.GetConstructors().OrderByDescending(c => c.GetParameters().Length).First();
        var parameters = ctor.GetParameters();
        var properties = parameters.ToDictionary(
            p => JsonNamingPolicy.CamelCase.ConvertName(p.Name!),
            p => p.HasDefaultValue && p.DefaultValue is null
                ? (object)new { anyOf = new object[] { ParameterSchema(p.ParameterType), new { type = "null" } } }
                : ParameterSchema(p.ParameterType));
        // These three properties are added for SheetFormDimensions on top of its constructor
        // parameters. Because required is built from the constructor, they are never listed as
        // required.
        if (type == typeof(SheetFormDimensions))
        {
            properties["cornerRadius"] = ParameterSchema(typeof(double));
            properties["bridgeHoleDiameter"] = ParameterSchema(typeof(double));
            properties["wallAngleDegrees"] = ParameterSchema(typeof(double));
        }
        // additionalProperties false tells schema readers that only the listed properties are
        // accepted.
        return new
        {
            type = "object", additionalProperties = false,
            properties,
            required = parameters.Where(p => !p.HasDefaultValue)
                .Select(p => JsonNamingPolicy.CamelCase.ConvertName(p.Name!)).ToArray()
        };
    }
}

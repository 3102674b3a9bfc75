/*
 * Runs meshing, contact detection and solving in a separate worker executable, one job at a time,
 * and holds both the launcher calls and the worker-side entry points, plus preset materials. Each
 * public async call goes through RunAsync, which creates a fresh temporary folder and lets a
 * prepare delegate write input files there. It then starts the worker with command, folder, result
 * path and option, forwards its PROGRESS lines, and deserializes result.json. The Execute methods
 * are the worker side: they read those same files, compute, write the output path and announce
 * stages on standard output.
 */
using System.Diagnostics;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System.IO;
using Path = System.IO.Path;

namespace RalveLin.Analysis;

public static class AnalysisWorkerProcess
{
	/// <summary>
	/// Shared by every RunCoreAsync call, so at most one worker process runs at any moment across
	/// the whole application.
	/// </summary>
	private static readonly SemaphoreSlim Slot = new(1);
	public static async Task<AnalysisMesh> MeshAsync(IGeoObject[] snapshots, int dimension, AnalysisSettings settings, CancellationToken cancellation, Action<string>? progress = null)
	{
		settings.Validate();
		// && binds tighter than ||, so null or empty input is always rejected, while the 1 to 100
		// solids rule applies only when dimension is 3.
		if (snapshots == null || snapshots.Length == 0 || dimension == 3 && (snapshots.Length > 100 || snapshots.Any(s => s is not Solid)))
			throw new ArgumentException("3Dはソリッドを1～100個、2Dは平面の面または外周と穴の輪郭を選択してください。");
		// The prepare step writes source.jdc and settings.json, which ExecuteMesh reads back on
		// the worker side; the dimension travels as the option argument, e.g. "2" or "3".
		var mesh = await RunAsync<AnalysisMesh>(async folder =>
		{
			await Task.Run(() =>
			{
				var p = Project.CreateSimpleProject();
				foreach (var i in snapshots) p.GetActiveModel().Add(i);
				if (!p.WriteToFile(Path.Combine(folder, "source.jdc"))) throw new IOException("解析用の図形を保存できませんでした。");
				File.WriteAllText(Path.Combine(folder, "settings.json"), System.Text.Json.JsonSerializer.Serialize(settings));
			}, cancellation);
		}, "analysis-mesh-v1", dimension.ToString(), settings.TimeoutSeconds, cancellation, progress);
		return mesh;
	}
	/// <summary>
	/// Writes only the geometry, with no settings file; the worker reads it back in
	/// ExecuteContacts.
	/// </summary>
	public static Task<AnalysisAssembly> DetectContactsAsync(IGeoObject[] snapshots, AnalysisSettings settings, CancellationToken cancellation, Action<string>? progress = null) =>
		RunAsync<AnalysisAssembly>(folder => Task.Run(() =>
		{
			var p = Project.CreateSimpleProject();
			foreach (var i in snapshots) p.GetActiveModel().Add(i);
			if (!p.WriteToFile(Path.Combine(folder, "source.jdc"))) throw new IOException("解析用の図形を保存できませんでした。");
		}, cancellation), "analysis-contacts-v1", "contacts", settings.TimeoutSeconds, cancellation, progress);
	public static int ExecuteContacts(string folder, string output)
	{
		// Set before the project file is read in this worker process.
		SettingsGlobalFileName.neverSaveGlobalSettings = true;
		var model = Project.ReadFromFile(Path.Combine(folder, "source.jdc")).GetActiveModel();
		Console.WriteLine("PROGRESS 接合面を検出しています");
		var result = AnalysisAssembly.PrepareGeometry(Enumerable.Range(0, model.Count).Select(i => model[i]).ToArray(), folder);
		File.WriteAllText(output, JsonSerializer.Serialize(result));
		return 0;
	}

	/// <summary>
	/// The problem is streamed into problem.json, which ExecuteSolve deserializes on the worker
	/// side.
	/// </summary>
	public static Task<AnalysisResult> SolveAsync(AnalysisProblem problem, CancellationToken cancellation, Action<string>? progress = null) => RunAsync<AnalysisResult>(async folder =>
	{
		using var s = File.Create(Path.Combine(folder, "problem.json"));
		await System.Text.Json.JsonSerializer.SerializeAsync(s, problem, cancellationToken: cancellation);
	}, "analysis-solve-v1", "solve", problem.Settings.TimeoutSeconds, cancellation, progress);

	/// <summary>
	/// Uses an explicit timeout instead of one from settings, and passes no progress callback, so
	/// PROGRESS lines from this job are dropped.
	/// </summary>
	public static Task<MemberResult> SolveMembersAsync(MemberProblem problem, int timeout, CancellationToken cancellation) => RunAsync<MemberResult>(folder =>
		File.WriteAllTextAsync(Path.Combine(folder, "members.json"), System.Text.Json.JsonSerializer.Serialize(problem), cancellation),
		"analysis-members-v1", "solve", timeout, cancellation, null);

	public static int ExecuteMembers(string folder, string output)
	{
		var problem = System.Text.Json.JsonSerializer.Deserialize<MemberProblem>(File.ReadAllText(Path.Combine(folder, "members.json"))) ?? throw new InvalidDataException("部材の解析条件が空です。");
		File.WriteAllText(output, System.Text.Json.JsonSerializer.Serialize(MemberSolver.Solve(problem, CancellationToken.None)));
		return 0;
	}

	/// <summary>
	/// Task.Run moves the prepare delegate, the process start and the waiting off the caller's
	/// context.
	/// </summary>
	private static Task<T> RunAsync<T>(Func<string, Task> prepare, string command, string option, int timeout, CancellationToken cancellation, Action<string>? progress) =>
		Task.Run(() => RunCoreAsync<T>(prepare, command, option, timeout, cancellation, progress), cancellation);

	private static async Task<T> RunCoreAsync<T>(Func<string, Task> prepare, string command, string option, int timeout, CancellationToken cancellation, Action<string>? progress)
	{
		// Awaited before the try block, so a wait cancelled here never reaches the finally and
		// never releases a slot it did not take.
		await Slot.WaitAsync(cancellation);
		var root = Path.GetFullPath(Path.Combine(Path.GetTempPath(), "CyneVia-Analysis"));
		// A GUID in "N" format gives each run its own folder under the shared temp root.
		var folder = Path.Combine(root, Guid.NewGuid().ToString("N"));
		Process? child = null;
		try
		{
			Directory.CreateDirectory(folder);
			await prepare(folder);
			cancellation.ThrowIfCancellationRequested();
			var worker = Path.Combine(AppContext.BaseDirectory, "IxviToKernelWorker.exe");
			if (!File.Exists(worker)) throw new FileNotFoundException("解析用のIxviToKernelWorker.exeが見つかりません。", worker);
			var start = new ProcessStartInfo(worker) { UseShellExecute = false, CreateNoWindow = true, RedirectStandardError = true, RedirectStandardOutput = true };
			var result = Path.Combine(folder, "result.json");
			// Argument order is command, input folder, result path, option, which matches the
			// folder and output parameters of the Execute methods.
			start.ArgumentList.Add(command);
			start.ArgumentList.Add(folder);
			start.ArgumentList.Add(result);
			start.ArgumentList.Add(option);
			start.StandardErrorEncoding = Encoding.UTF8;
			start.StandardOutputEncoding = Encoding.UTF8;
			child = Process.Start(start) ?? throw new IOException("解析処理を起動できませんでした。");
			// Both redirected streams are drained while the process runs, so a full pipe buffer
			// cannot stall the worker.
			var stderr = child.StandardError.ReadToEndAsync();
			var stdout = ReadProgressAsync();
			using (var deadline = CancellationTokenSource.CreateLinkedTokenSource(cancellation))
			{
				// The linked source fires on either the caller's cancellation or the timeout, so
				// the catch below tells them apart by checking the caller's token.
				deadline.CancelAfter(TimeSpan.FromSeconds(timeout));
				try { await child.WaitForExitAsync(deadline.Token); }
				catch (OperationCanceledException) { Stop(child); await Task.WhenAll(stdout, stderr); cancellation.ThrowIfCancellationRequested(); throw new TimeoutException("制限時間を超えたため処理を中止しました。元図形は保持しています。"); }
				await stdout;
				var error = await stderr;
				cancellation.ThrowIfCancellationRequested();
				// A nonzero exit code or a missing result file both count as failure; the full
				// stderr text goes into Data for diagnostics, and a shortened form becomes the
				// message.
				if (child.ExitCode != 0 || !File.Exists(result))
					throw new InvalidOperationException(WorkerFailureMessage(error)) { Data = { ["WorkerDetails"] = error } };
				using var r = File.OpenRead(result);
				return await System.Text.Json.JsonSerializer.DeserializeAsync<T>(r, cancellationToken: cancellation) ?? throw new InvalidDataException("解析結果が空です。");
			}
		}
		finally
		{
			// Runs on every path, including success, so a worker still running after an error is
			// killed before its handle is disposed.
			if (child != null) { Stop(child); child.Dispose(); }
			// Deletes only when the folder's parent resolves to the temp root, and ignores IO and
			// access errors so cleanup never masks the real exception.
			if (Path.GetDirectoryName(Path.GetFullPath(folder)) == root)
				try { Directory.Delete(folder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
			Slot.Release();
		}

		async Task ReadProgressAsync()
		{
			while (await child!.StandardOutput.ReadLineAsync() is { } line)
			{
				// Only lines with the 9-character "PROGRESS " prefix are forwarded, with the
				// prefix removed, e.g. "PROGRESS meshing" reaches the callback as "meshing".
				if (line.StartsWith("PROGRESS ")) progress?.Invoke(line[9..]);
			}
		}
	}

	/// <summary>
	/// Keeps the stderr lines before the first stack frame ("at ...") or "---" separator, strips a
	/// leading exception type name, then caps the text at 1200 characters. For example,
	/// "System.IO.IOException: disk full\n   at X.Y()" becomes "disk full".
	/// </summary>
	private static string WorkerFailureMessage(string error)
	{
		if (string.IsNullOrWhiteSpace(error)) return "解析処理を完了できませんでした。解析条件と形状を確認してください。";
		var lines = error.Replace("\r", "").Split('\n').TakeWhile(line => !line.TrimStart().StartsWith("at ", StringComparison.Ordinal) && !line.TrimStart().StartsWith("---", StringComparison.Ordinal));
		var message = string.Join("\n", lines).Trim();
		message = System.Text.RegularExpressions.Regex.Replace(message, @"^(?:[A-Za-z_][\w`]*\.)*[A-Za-z_][\w`]*Exception:\s*", "");
		return message.Length <= 1200 ? message : message[..1200];
	}
	/// <summary>
	/// Kills the whole process tree and waits up to 5 seconds; InvalidOperationException is
	/// swallowed so cleanup can continue.
	/// </summary>
	private static void Stop(Process process) { try { if (!process.HasExited) { process.Kill(entireProcessTree: true); process.WaitForExit(5000); } } catch (InvalidOperationException) { } }
	public static int ExecuteMesh(string folder, string output, int dimension)
	{
		SettingsGlobalFileName.neverSaveGlobalSettings = true;
		var settings = System.Text.Json.JsonSerializer.Deserialize<AnalysisSettings>(File.ReadAllText(Path.Combine(folder, "settings.json")))!;
		settings.Validate();
		var p = Project.ReadFromFile(Path.Combine(folder, "source.jdc"));
		var model = p.GetActiveModel();
		// Worker-side recheck of the count rule, since the model is read back from the file.
		if (model.Count == 0 || dimension == 3 && model.Count > 100) throw new InvalidOperationException("3Dはソリッドを1～100個、2Dは平面の面または外周と穴の輪郭を選択してください。");
		AnalysisMesh? direct = null;
		AnalysisAssembly? assembly = null;
		var inputFile = Path.Combine(folder, dimension == 2 ? "input.in2d" : "input.step");
		Plane plane = Plane.XYPlane;
		Dictionary<int, int>? groupMap = null;
		if (dimension == 3)
		{
			// Each object must be a Solid with exactly one shell.
			if (Enumerable.Range(0, model.Count).Any(i => !(model[i] is Solid s && s.Shells.Length == 1))) throw new ArgumentException("閉じたソリッドを選択してください。");
			if (model.Count > 1)
			{
				Console.WriteLine("PROGRESS 材料の境界を保持して接合面を作成しています");
				// With several solids, PrepareGeometry builds the joined geometry, and meshing
				// switches its input to assembly.brep in the same folder; a single solid is
				// exported as STEP instead.
				assembly = AnalysisAssembly.PrepareGeometry(Enumerable.Range(0, model.Count).Select(i => model[i]).ToArray(), folder);
				inputFile = Path.Combine(folder, "assembly.brep");
			}
			else
			{
				Console.WriteLine("PROGRESS ソリッドから解析用の形状を準備しています");
				new ExportStep().WriteToFile(inputFile, p);
			}
		}
		else
		{
			// A single Face is used as is; otherwise all selected objects are combined into one
			// planar region.
			Face? face = model.Count == 1 ? model[0] as Face : null;
			face ??= AnalysisSimplify2D.CreatePlanarRegion(Enumerable.Range(0, model.Count).Select(i => model[i]).ToArray(), CancellationToken.None);
			if (face?.Surface is not PlaneSurface ps) throw new ArgumentException("平面の面、または閉じた平面輪郭を選択してください。");
			plane = AnalysisPlane.FromGeometry(ps.Plane);
			// When the rectangle mesher succeeds, direct is set and the native mesher and boundary
			// remapping below are skipped, because groupMap stays null.
			if (AnalysisRectangleMesher.TryCreate(face, plane, settings, out direct)) Console.WriteLine("PROGRESS 長方形に沿った四角形の格子を作成しました");
			else groupMap = WritePlanarGeometry(inputFile, face, plane, settings);
		}
		if (direct is null)
		{
			Console.WriteLine("PROGRESS 初期メッシュを生成しています");
			direct = AnalysisNativeMesher.Generate(inputFile, dimension, settings.MeshSize, Path.Combine(AppContext.BaseDirectory, "AnalysisNative"), dimension == 2 ? settings.LocalRefinements : null, settings.PairRectangles);
		}
		if (assembly != null)
			direct = assembly.Connect(direct, settings.ExcludedContactGroups);
		// The product is computed in long so that a large point count times 3 cannot overflow int
		// before the comparison.
		if ((long)direct.Points.Length * dimension > direct.MaximumDegreesOfFreedom)
			throw new InvalidOperationException("生成メッシュの自由度が上限を超えました。メッシュ寸法を大きくしてください。");
		if (dimension == 2)
		{
			// A 2D mesh is in plane coordinates, so the plane frame is stored with it.
			direct.Origin = [plane.Location.x, plane.Location.y, plane.Location.z];
			direct.AxisX = [plane.DirectionX.x, plane.DirectionX.y, plane.DirectionX.z];
			direct.AxisY = [plane.DirectionY.x, plane.DirectionY.y, plane.DirectionY.z];
			if (groupMap != null) foreach (var b in direct.Boundaries)
			{
				// Boundary groups from the native mesher are segment numbers from
				// WritePlanarGeometry; each is replaced by its CAD edge tag, and an unmapped group
				// is an error.
				if (groupMap.TryGetValue(b.Group, out var area)) b.Group = area;
				else throw new InvalidDataException("CADの辺とメッシュ境界の対応がありません。");
			}
		}
		Console.WriteLine("PROGRESS 二次要素の品質を検査しています");
		if (direct.UsesTetrahedra)
		{
			AnalysisTetrahedron.ValidateStraightEdges(direct);
			// The gradient output is discarded in these loops; tetrahedra are evaluated once, at
			// the centroid (0.25, 0.25, 0.25).
			foreach (var e in direct.Elements) AnalysisSolver.Gradient(3, direct.Points, e, [0.25, 0.25, 0.25], out _);
		}
		else
		{
			// Other elements are tested at the 3-point Gauss abscissae, ±0.7746 and 0, in each
			// direction; 2D uses a single dummy z loop.
			foreach (var e in direct.Elements)
				foreach (var z in new[] { -Math.Sqrt(0.6), 0, Math.Sqrt(0.6) }) foreach (var y in new[] { -Math.Sqrt(0.6), 0, Math.Sqrt(0.6) }) foreach (var x in dimension == 3 ? new[] { -Math.Sqrt(0.6), 0, Math.Sqrt(0.6) } : new double[1])
							AnalysisSolver.Gradient(dimension, direct.Points, e, dimension == 2 ? new double[] { z, y } : new double[] { z, y, x }, out _);
		}
		File.WriteAllText(output, System.Text.Json.JsonSerializer.Serialize(direct));
		return 0;
	}
	public static int ExecuteSolve(string folder, string output)
	{
		AnalysisProblem problem;
		using (var input = File.OpenRead(Path.Combine(folder, "problem.json"))) problem = System.Text.Json.JsonSerializer.Deserialize<AnalysisProblem>(input)!;
		// Solver progress is written as PROGRESS lines, which ReadProgressAsync in the parent
		// forwards.
		var result = AnalysisSolver.Solve(problem, CancellationToken.None, s => Console.WriteLine("PROGRESS " + s));
		using var n = File.Create(output);
		System.Text.Json.JsonSerializer.Serialize(n, result);
		return 0;
	}
	/// <summary>
	/// Writes the outline and holes as closed chains of straight segments and returns a map from
	/// 1-based segment number to the tag of the CAD curve that segment came from.
	/// </summary>
	private static Dictionary<int, int> WritePlanarGeometry(string file, Face face, Plane plane, AnalysisSettings settings)
	{
		var points = new List<GeoPoint2D>();
		var segments = new List<(int A, int B, int Group)>();
		int tagCounter = 0;
		var borders = new[] { face.Area.Outline }.Concat(face.Area.Holes).ToArray();
		for (int bi = 0; bi < borders.Length; bi++)
		{
			var parts = new List<(GeoPoint2D Point, int Tag)>();
			var border = borders[bi];
			for (int ci = 0; ci < border.Count; ci++)
			{
				var c = border[ci];
				// Tags count from 1 across all borders, one for each curve, so they never repeat
				// between the outline and the holes.
				int tag = ++tagCounter;
				// Maps a curve parameter through the face surface into 3D, then projects it onto
				// the analysis plane.
				GeoPoint2D Point(double at) => plane.Project(face.Surface.PointAt(c.PointAt(at)));
				void Sample(double a, double b, GeoPoint2D pa, GeoPoint2D pb, int depth)
				{
					double mid = (a + b) / 2;
					var pm = Point(mid);
					var chord = Geometry.Dist(pm, new GeoPoint2D((pa.x + pb.x) / 2, (pa.y + pb.y) / 2));
					var q1 = Point((3 * a + b) / 4);
					var q2 = Point((a + 3 * b) / 4);
					// The deviation is the largest distance between the curve and the straight
					// chord at the midpoint and both quarter points.
					chord = Math.Max(chord, Math.Max(Geometry.Dist(q1, new GeoPoint2D((3 * pa.x + pb.x) / 4, (3 * pa.y + pb.y) / 4)), Geometry.Dist(q2, new GeoPoint2D((pa.x + 3 * pb.x) / 4, (pa.y + 3 * pb.y) / 4))));
					// The span is halved until the deviation is within GeometryTolerance and the
					// chord is no longer than MeshSize; each accepted piece adds only its start
					// point, because its end is the next piece's start.
					if (chord > settings.GeometryTolerance || Geometry.Dist(pa, pb) > settings.MeshSize)
					{
						// The depth limit of 22 and the 50000 piece cap stop the bisection from
						// growing without bound on very small tolerances.
						if (depth >= 22 || parts.Count > 50000) throw new ArgumentException("輪郭が細かすぎます。許容差を大きくしてください。");
						Sample(a, mid, pa, pm, depth + 1); Sample(mid, b, pm, pb, depth + 1);
					}
					else parts.Add((pa, tag));
				}
				Sample(0, 1, Point(0), Point(1), 0);
			}
			double signed = 0;
			for (int i = 0; i < parts.Count; i++)
			{
				var a = parts[i].Point; var b = parts[(i + 1) % parts.Count].Point;
				// The shoelace sum is twice the signed area; for example, the unit square
				// (0,0),(1,0),(1,1),(0,1) gives +2, meaning counterclockwise order.
				signed += a.x * b.y - b.x * a.y;
			}
			// The outline (bi 0) must come out counterclockwise and holes clockwise. A
			// counterclockwise hole is therefore reversed, which swaps each segment's endpoints
			// while the point order stays the same.
			bool reverse = (signed > 0) != (bi == 0);
			int offset = points.Count;
			points.AddRange(parts.Select(p => p.Point));
			for (int i = 0; i < parts.Count; i++)
			{
				// Point numbers in the file are 1-based and offset by the points of earlier
				// borders; the modulo closes each border back to its first point.
				int a = offset + i + 1, b = offset + (i + 1) % parts.Count + 1;
				if (reverse) (a, b) = (b, a);
				segments.Add((a, b, parts[i].Tag));
			}
		}
		using var writer = new StreamWriter(file, false, new UTF8Encoding(false));
		writer.WriteLine("splinecurves2dv2\n2\npoints");
		for (int i = 0; i < points.Count; i++) writer.WriteLine(FormattableString.Invariant($"{i + 1} {points[i].x:R} {points[i].y:R}"));
		writer.WriteLine("segments");
		var map = new Dictionary<int, int>();
		for (int i = 0; i < segments.Count; i++)
		{
			// The -bc value carries the curve tag, and map records the same tag under the
			// segment's 1-based file number.
			var s = segments[i]; writer.WriteLine($"1 0 2 {s.A} {s.B} -bc={s.Group}"); map[i + 1] = s.Group;
		}
		writer.WriteLine("materials\n1 domain");
		return map;
	}
}
public static class MaterialPresets
{
	/// <summary>
	/// Source references shared by several presets; a preset citing more than one joins them with a
	/// newline.
	/// </summary>
	private const string Misumi = "https://jp.meviy.misumi-ec.com/help/ja/technical_info/mpb_shape-material/33685/";
	private const string Metal = "https://www.nipponkinzoku.co.jp/assets/images/2015/10/MG_spec_1.pdf";
	private const string Stainless = "https://stainless.nipponsteel.com/campaigns/fw/pdf/nssc_fw_pamphlet.pdf";
	/// <summary>
	/// Built once from a fresh catalog, so it holds every preset's id and its unmodified name.
	/// </summary>
	private static readonly Dictionary<string, string> defaultNames = Create().Materials.ToDictionary(m => m.Id, m => m.Name);
	/// <summary>
	/// Only a material that still has its preset's name for its id is shown through DialogText;
	/// renamed or custom materials are shown as stored.
	/// </summary>
	internal static string DisplayName(AnalysisMaterial material) =>
		defaultNames.TryGetValue(material.Id, out var name) && name == material.Name
			? DialogText.Get(name) : material.Name;
	/// <summary>
	/// Condition is always set to the same fixed reference-value text. Judging by the notes, E is
	/// in N/mm², density in kg/m³, conductivity in W/(m·K), specific heat in J/(kg·K), and
	/// expansion in 10⁻⁶/K.
	/// </summary>
	private static AnalysisMaterial M(string id, string name, double e, double nu, double rho, double k, double cp, double alpha, string source, string notes) => new()
	{
		Id = id, Name = name, YoungModulus = e, PoissonRatio = nu, Density = rho, Conductivity = k, SpecificHeat = cp,
		ExpansionMicro = alpha, Source = source, Condition = "室温付近・等方性・線形解析用の参考値", Notes = notes
	};
	/// <summary>
	/// Returns a new catalog on each call, so callers can edit it without touching the presets or
	/// defaultNames.
	/// </summary>
	public static MaterialCatalog Create() => new()
	{
		Materials =
		[
			M("steel-ss400", "一般構造用鋼 SS400", 200000, .30, 7870, 58, 460, 11.7, Misumi, "E・密度・熱伝導率・膨張係数：ミスミ。ν=0.30、比熱460は鋼一般の解析用仮定でSS400実測値ではありません。強度・耐力の保証値ではありません。"),
			M("steel-s45c", "機械構造用炭素鋼 S45C", 205000, .30, 7840, 45, 490, 11.9, "https://www.kabuku.io/guide/metal/steel/s45c/", "物理的性質の表を使用。Eは205GPa欄を採用（併記N/mm²欄は丸め差あり）。熱処理別の強度は含みません。"),
			M("steel-scm440", "クロムモリブデン鋼 SCM440", 210000, .29, 7850, 42.7, 460, 11.0, Misumi + "\nhttps://www.kabuku.io/guide/metal/steel/scm440/", "E・密度・熱伝導率・膨張係数：ミスミ。ν：カブクの範囲上限0.29。比熱460は鋼一般の概算値でSCM440実測値ではありません。必要に応じ変更してください。"),
			M("stainless-sus304", "ステンレス SUS304", 193000, .30, 7930, 16.3, 500, 17.3, Stainless + "\n" + Metal, "比熱は0～100℃、熱伝導率は100℃の参考値を定数として使用。ν=0.30は解析用仮定。"),
			M("stainless-sus316", "ステンレス SUS316", 193000, .30, 7980, 13.0, 500, 15.9, Misumi, "E・密度・熱伝導率・膨張係数：ミスミ。ν=0.30、比熱500はオーステナイト系の解析用概算値です。"),
			M("stainless-sus430", "ステンレス SUS430", 200000, .30, 7700, 24.2, 460, 11.0, Stainless, "比熱は0～100℃、熱伝導率は100℃、膨張係数は室温～100℃。ν=0.30は解析用仮定。"),
			M("aluminum-a5052-h112", "アルミ合金 A5052-H112", 68000, .33, 2680, 137, 900, 23.7, "https://www.kabuku.io/guide/metal/aluminum/a5052/", "A5052一般の物理的性質を参考に使用。H112固有の保証値ではありません。強度表のH34値は使用していません。"),
			M("aluminum-a6061-t651", "アルミ合金 A6061-T651", 68900, .33, 2700, 167, 896, 23.6, "https://www.professionalplastics.com/professionalplastics/Aluminum6061DataSheet.pdf", "6061-T6/T651の代表値。膨張係数は20～100℃平均。νは参考推定値。"),
			M("copper-c1100", "タフピッチ銅 C1100", 110000, .34, 8940, 391, 390, 17.6, Misumi + "\n" + Metal, "比熱390はCu一般の参考値。ν=0.34は解析用仮定。調質による強度差は含みません。"),
			M("brass-c2801", "黄銅 C2801", 103000, .35, 8390, 121, 377, 20.8, "https://www.sakane-syoji.com/products/brass/C2801-%E7%9C%9F%E9%8D%AE/p/1006/", "阪根商事の物理的性質。比熱はJ/(kg K)として採用、膨張係数は20～300℃の平均。調質別強度は含みません。")
		]
	};
}

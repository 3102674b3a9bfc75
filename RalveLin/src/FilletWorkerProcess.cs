/*
 * Runs fillet creation and fillet-radius changes in a separate worker process. On the host side,
 * Capture and CaptureResize clone a shell and tag the clone in UserData with its request index,
 * each face's original index, the selected edges and the faces to resize. RunAsync writes all
 * snapshots into one project file, starts the worker with a mode, the file paths and the radius,
 * and waits under a timeout. It then maps each returned shell and face back to its request through
 * those tags. Inside the worker, Execute and ExecuteResize process each shell, carry the tags over
 * and report an exit code. A one-permit semaphore lets only one worker run at a time.
 */
using RalveLin.GeoObject;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using Path = System.IO.Path;

namespace RalveLin;

public static class FilletWorkerProcess
{
    /// <summary>
    /// These UserData keys carry the tags through the project file, so the host and the worker must
    /// use the same strings.
    /// </summary>
    private const string ShellKey = "RalveLin.FilletWorker.Shell";
    private const string FaceKey = "RalveLin.FilletWorker.Face";
    private const string EdgeKey = "RalveLin.FilletWorker.Selected";
    private const string SelectedEdgesKey = "RalveLin.FilletWorker.SelectedEdges";
    private const string ResizeFaceKey = "RalveLin.FilletWorker.ResizeFace";
    /// <summary>
    /// Acquired by RunAsync before any temp files are made and released in its finally, so worker
    /// runs happen one after another.
    /// </summary>
    private static readonly SemaphoreSlim WorkerSlot = new(1, 1);
    /// <summary>
    /// Writes a line only when the environment variable is exactly "1". Write failures of type
    /// IOException are ignored so that tracing cannot abort the run.
    /// </summary>
    private static void TraceTiming(Stopwatch watch, string phase)
    {
        if (Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_COMMAND") != "1") return;
        try { File.AppendAllText(Path.Combine(Path.GetTempPath(), "CyneVia_FilletCommand.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " [FilletWorker] " + phase + " ms=" + watch.ElapsedMilliseconds + Environment.NewLine); }
        catch (IOException) { }
    }
    /// <summary>
    /// OriginalFaces, DisplaySourceFaces and DisplayCaches are parallel arrays indexed by a face's
    /// position in Original.Faces.
    /// </summary>
    internal sealed class Request
    {
        internal Shell Original;
        internal Shell Snapshot;
        internal Face[] OriginalFaces;
        internal Face[] DisplaySourceFaces;
        internal Face.ShadedDisplayCache[] DisplayCaches;
        internal IGeoObjectOwner Owner;
    }
    /// <summary>
    /// Clones the shell and tags each cloned face with the index of its original face. For example,
    /// original face 3 gives a clone tagged 3; the worker copies that tag onto derived faces, and
    /// RunAsync turns it back into a reference to OriginalFaces[3]. Each selected edge is marked on
    /// the clone's curve, and index records the request's position.
    /// </summary>
    internal static Request Capture(Shell original, IEnumerable<Edge> selected, int index)
    {
        Dictionary<Edge, Edge> edgeMap = [];
        Dictionary<Face, Face> faceMap = [];
        Shell copy = original.Clone(edgeMap, null, faceMap);
        copy.ForgetRememberedFaces();
        Face[] faces = original.Faces;
        // The faceMap indexer throws if Clone did not map an original face.
        for (int i = 0; i < faces.Length; i++) faceMap[faces[i]].UserData[FaceKey] = i;
        List<Edge> targets = [];
        foreach (Edge edge in selected)
        {
            // Throws if a selected edge is not part of this shell's clone or its cloned curve is
            // not an IGeoObject.
            if (!edgeMap.TryGetValue(edge, out Edge cloned) || cloned.Curve3D is not IGeoObject geo)
                throw new InvalidOperationException("フィレットの選択エッジを複製できませんでした。");
            geo.UserData[EdgeKey] = true;
            targets.Add(cloned);
        }
        // The edge array is stored only when edges were selected; Execute falls back to scanning
        // the curve marks when it is absent.
        if (targets.Count > 0)
            copy.UserData[SelectedEdgesKey] = targets.ToArray();
        copy.UserData[ShellKey] = index;
        return new Request
        {
            Original = original,
            OriginalFaces = faces,
            Snapshot = copy,
            Owner = original.Owner,
            DisplaySourceFaces = faces.Select(face => faceMap[face]).ToArray(),
            DisplayCaches = faces.Select(face => face.CaptureShadedDisplayCache()).ToArray()
        };
    }
    /// <summary>
    /// Only original faces that the result remembers as exactly one face get their captured shading
    /// cache offered to that face. Split faces, removed faces and faces with no matching original
    /// are skipped. Returns how many faces accepted a cache, or 0 when nothing was captured.
    /// </summary>
    internal static int ReuseDisplayCaches(Request request, Shell result, double precision,
        CancellationToken cancellation)
    {
        if (request.DisplayCaches == null || request.DisplaySourceFaces == null) return 0;
        int reused = 0;
        foreach (KeyValuePair<Face, List<Face>> pair in result.GetRememberedMultiDictionary(request.Original))
        {
            cancellation.ThrowIfCancellationRequested();
            if (pair.Value.Count != 1) continue;
            // A -1 here means the remembered key is not one of the captured original faces.
            int index = Array.IndexOf(request.OriginalFaces, pair.Key);
            if (index >= 0 && pair.Value[0].TryReuseShadedDisplayCache(request.DisplaySourceFaces[index],
                request.DisplayCaches[index], precision))
                reused++;
        }
        return reused;
    }
    /// <summary>
    /// Captures with no edges, then marks the clone faces whose index matches a selected face. An
    /// empty selection, or a face that does not belong to the shell (IndexOf gives -1), throws.
    /// Duplicate faces collapse in the set.
    /// </summary>
    internal static Request CaptureResize(Shell original, IEnumerable<Face> selected, int index)
    {
        Request request = Capture(original, [], index);
        HashSet<int> selectedIndexes = new(selected.Select(face => Array.IndexOf(request.OriginalFaces, face)));
        if (selectedIndexes.Count == 0 || selectedIndexes.Contains(-1))
            throw new InvalidOperationException("変更するフィレット面を選択してください。");
        foreach (Face face in request.Snapshot.Faces)
            if (selectedIndexes.Contains((int)face.UserData.GetData(FaceKey)))
                face.UserData[ResizeFaceKey] = true;
        return request;
    }
    internal static async Task<Shell[]> RunAsync(Request[] requests, double radius,
        int timeoutSeconds, CancellationToken cancellation, bool resize = false)
    {
        Stopwatch timing = Stopwatch.StartNew();
        // The worker executable must sit in the application's base directory.
        string executable = Path.Combine(AppContext.BaseDirectory, "IxviToKernelWorker.exe");
        if (!File.Exists(executable))
            throw new InvalidOperationException(
                "フィレット計算用プログラムがありません。IxviToKernelWorkerを含む修正版を配置してください。");
        // If cancellation occurs while waiting, the method throws before the try block, so the
        // finally never releases a slot it did not acquire.
        await WorkerSlot.WaitAsync(cancellation).ConfigureAwait(true);
        string root = Path.GetFullPath(Path.Combine(Path.GetTempPath(), "CyneVia-Fillet"));
        // Each run gets its own subfolder under a shared root, and the finally block deletes it.
        string folder = Path.Combine(root, Guid.NewGuid().ToString("N"));
        Process? child = null;
        try
        {
            Directory.CreateDirectory(folder);
            string input = Path.Combine(folder, "input.jdc");
            string output = Path.Combine(folder, "output.jdc");
            await Task.Run(() =>
            {
                cancellation.ThrowIfCancellationRequested();
                // All requests go into one project, and each shell carries its ShellKey index so
                // the results can be told apart.
                Project snapshots = Project.CreateSimpleProject();
                foreach (Request request in requests)
                    snapshots.GetActiveModel().Add(request.Snapshot);
                if (!snapshots.WriteToFile(input))
                    throw new IOException("フィレット計算用データを作成できませんでした。");
            }, cancellation).ConfigureAwait(true);
            cancellation.ThrowIfCancellationRequested();
            ProcessStartInfo start = new(executable)
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                StandardErrorEncoding = System.Text.Encoding.UTF8,
                StandardOutputEncoding = System.Text.Encoding.UTF8,
                WorkingDirectory = AppContext.BaseDirectory
            };
            // The arguments are the mode, input path, output path and radius. The radius uses the
            // round-trip format with invariant culture so the worker parses exactly the same
            // double whatever the locale.
            foreach (string argument in new[] { resize ? "fillet-resize-v1" : "fillet-v1",
            input, output, radius.ToString("R", CultureInfo.InvariantCulture) })
                start.ArgumentList.Add(argument);
            child = Process.Start(start) ?? throw new IOException("フィレット計算を開始できませんでした。");
            TraceTiming(timing, "input written / child started");
            // Both pipes are drained from the start, so a child that writes a lot cannot block on
            // a full pipe before it exits.
            Task<string> standardError = child.StandardError.ReadToEndAsync(), standardOutput = child.StandardOutput.ReadToEndAsync();
            using CancellationTokenSource deadline = CancellationTokenSource.CreateLinkedTokenSource(cancellation);
            // The linked token fires on caller cancellation or after timeoutSeconds, whichever
            // comes first.
            deadline.CancelAfter(TimeSpan.FromSeconds(timeoutSeconds));
            try { await child.WaitForExitAsync(deadline.Token).ConfigureAwait(true); }
            catch (OperationCanceledException)
            {
                // The child is killed and its streams drained. Only then is the caller's token
                // checked, to report a cancellation rather than a timeout.
                StopOwnedWorker(child);
                await Task.WhenAll(standardError, standardOutput);
                if (cancellation.IsCancellationRequested) throw new OperationCanceledException(cancellation);
                throw new TimeoutException("フィレット計算が" + timeoutSeconds +
                    "秒を超えたため中止しました。元の形状は変更していません。");
            }
            // A cancellation that arrives after the child finishes still aborts before the output
            // is used.
            string error = await standardError; TraceTiming(timing, "child completed"); await standardOutput; cancellation.ThrowIfCancellationRequested();
            // A nonzero exit code or a missing output file both count as failure. The message
            // depends on the mode.
            if (child.ExitCode != 0 || !File.Exists(output))
                throw new InvalidOperationException(resize
                    ? "指定した半径ではフィレットを変更できませんでした。周囲の形状との干渉や、変更に対応していない接続形状が考えられます。元の形状は変更していません。"
                    : "指定した半径・エッジではフィレットを作成できませんでした。元の形状は変更していません。");
            Shell[] results = await Task.Run(() =>
            {
                cancellation.ThrowIfCancellationRequested();
                Project roundedProject = Project.ReadFromFile(output);
                TraceTiming(timing, "output read");
                Shell[] restored = new Shell[requests.Length];
                foreach (Shell rounded in roundedProject.GetActiveModel().OfType<Shell>())
                {
                    // Each shell's index must be an int inside the request range and not seen
                    // before. For example, with two requests a shell tagged 1 fills restored[1],
                    // and a second shell tagged 1 throws.
                    if (rounded.UserData.GetData(ShellKey) is not int requestIndex ||
                        requestIndex < 0 || requestIndex >= restored.Length || restored[requestIndex] != null)
                        throw new InvalidDataException("Invalid fillet worker shell mapping.");
                    rounded.UserData.Remove(ShellKey);
                    foreach (Face face in rounded.Faces)
                    {
                        // A face still tagged with an original index gets a FaceReference to that
                        // original face, linking the result face to the face it came from.
                        if (face.UserData.GetData(FaceKey) is int originalFace)
                        {
                            if (originalFace < 0 || originalFace >= requests[requestIndex].OriginalFaces.Length)
                                throw new InvalidDataException("Invalid fillet worker face mapping.");
                            face.UserData["RalveLin.RememberFace"] =
                                new FaceReference(requests[requestIndex].OriginalFaces[originalFace]);
                        }
                        // Removes the transport tags so they do not stay on the returned geometry.
                        face.UserData.Remove(FaceKey);
                        face.UserData.Remove(ResizeFaceKey);
                    }
                    foreach (Edge edge in rounded.Edges)
                        if (edge.Curve3D is IGeoObject geo) geo.UserData.Remove(EdgeKey);
                    // Clears the owner the shell was given when the output project was read, then
                    // rebinds its topology to the shell itself.
                    rounded.Owner = null;
                    rounded.RebindTopologyOwners();
                    restored[requestIndex] = rounded;
                }
                // Every request must get exactly one shell back, or the whole batch fails.
                if (restored.Any(shell => shell == null)) throw new InvalidDataException("Missing fillet worker result.");
                cancellation.ThrowIfCancellationRequested();
                return restored;
            }, cancellation).ConfigureAwait(true);
            TraceTiming(timing, "output rebuilt");
            return results;
        }
        finally
        {
            // The child is killed if it is still alive. The folder is deleted only when its parent
            // is exactly the shared root, and IO or permission errors during deletion are ignored.
            if (child != null) { StopOwnedWorker(child); child.Dispose(); }
            if (Path.GetDirectoryName(Path.GetFullPath(folder)) == root)
            {
                try { Directory.Delete(folder, true); }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
            WorkerSlot.Release();
        }
    }
    /// <summary>
    /// Kills the whole process tree and waits up to five seconds. An InvalidOperationException from
    /// a process that cannot be queried is ignored.
    /// </summary>
    private static void StopOwnedWorker(Process child)
    {
        try
        {
            // 中止・タイムアウトの連鎖を含め、本体が起動した子だけを止める。
            if (!child.HasExited)
            {
                child.Kill(entireProcessTree: true);
                child.WaitForExit(5000);
            }
        }
        catch (InvalidOperationException) { }
    }
    /// <summary>
    /// Worker entry for resize mode. It returns 2 for a bad radius, 5 when a change fails, 7 when
    /// nothing could be written and 0 on success. Any one failing shell stops the run with no
    /// output.
    /// </summary>
    public static int ExecuteResize(string input, string output, double radius)
    {
        // Keeps the worker process from saving global settings.
        SettingsGlobalFileName.neverSaveGlobalSettings = true;
        // The radius must be finite and larger than Precision.eps; NaN, infinity and 0 all return
        // 2.
        if (!double.IsFinite(radius) || radius <= Precision.eps) return 2;
        Project source = Project.ReadFromFile(input), result = Project.CreateSimpleProject();
        foreach (Shell rounded in source.GetActiveModel().OfType<Shell>())
        {
            Face[] targets = [.. rounded.Faces.Where(f => f.UserData.GetData(ResizeFaceKey) is true)];
            Shell changed = FilletRadiusEditing.ChangeRadius(rounded, targets, radius);
            if (changed == null) return 5;
            changed.ForgetRememberedFaces();
            foreach (Face f in changed.Faces) f.UserData.Remove(ResizeFaceKey);
            // Copies the request index across so RunAsync can put the changed shell back in the
            // right slot.
            changed.UserData[ShellKey] = rounded.UserData.GetData(ShellKey);
            result.GetActiveModel().Add(changed);
        }
        return result.GetActiveModel().Count <= 0 || !result.WriteToFile(output) ? 7 : 0;
    }
    /// <summary>
    /// Worker entry for fillet mode. It returns 2 for a bad radius, 3 for missing or foreign edges,
    /// 4 when an edge cannot be followed after an earlier fillet, 5 when a fillet fails, 6 when
    /// strict validation fails and 7 when writing fails.
    /// </summary>
    public static int Execute(string input, string output, double radius)
    {
        Stopwatch timing = Stopwatch.StartNew();
        SettingsGlobalFileName.neverSaveGlobalSettings = true;
        if (!double.IsFinite(radius) || radius <= Precision.eps) return 2;
        Project source = Project.ReadFromFile(input), result = Project.CreateSimpleProject();
        TraceTiming(timing, "execute input read");
        foreach (Shell original in source.GetActiveModel().OfType<Shell>())
        {
            // Prefers the edge array stored on the shell, then removes that array so it is not
            // written to the output.
            Edge[] targets = (original.UserData.GetData(SelectedEdgesKey) as Edge[]) ??
                [.. original.Edges.Where(e => (e.Curve3D as IGeoObject)?.UserData.GetData(EdgeKey) is true)];
            original.UserData.Remove(SelectedEdgesKey);
            if (targets.Any(e => e == null || !original.Edges.Contains(e))) return 3;
            if (targets.Length == 0) return 3;
            List<List<Edge>> groups = [];
            // An edge joins every group it shares a vertex with, or whose edge forms full
            // rectangular end rims with it at this radius, and those groups merge into the first
            // one. For example, A(v1-v2), then B(v3-v4), then C(v2-v3) gives groups [A] and [B],
            // which C merges into [A, C, B].
            foreach (Edge edge in targets)
            {
                List<Edge>[] connected = [.. groups.Where(g => g.Any(e => e.Vertex1 == edge.Vertex1 ||
                    e.Vertex1 == edge.Vertex2 || e.Vertex2 == edge.Vertex1 || e.Vertex2 == edge.Vertex2 ||
                    BRepOperation.AreFullRectangularEndRims(e, edge, radius)))];
                if (connected.Length == 0) groups.Add([edge]);
                else { connected[0].Add(edge); foreach (List<Edge> same in connected.Skip(1)) { connected[0].AddRange(same); groups.Remove(same); } }
            }
            Shell current = original;
            // Records the original faces so later shells can be traced back to them.
            original.RememberFaces();
            foreach (List<Edge> group in groups)
            {
                // The first group uses the original edges directly. Later groups are translated
                // through the faces remembered from the original into the current, already
                // filleted shell.
                Edge[] mapped = ReferenceEquals(current, original) ? [.. group] :
                    [.. group.Select(e => current.GetCorrespondingEdge(e, current.GetRememberedMultiDictionary(original)))];
                if (mapped.Any(e => e == null)) return 4;
                // Groups are filleted one after another, each on the previous result. A null shell
                // or null fence from any group aborts the run.
                current = Make3D.MakeFillet(mapped, radius, out Shell fence);
                TraceTiming(timing, "execute rounded");
                if (current == null || fence == null) return 5;
            }
            // The result must pass strict validation at a tolerance of 1e-5, and the violation
            // text goes to standard error.
            if (!BRepDiagnostics.ValidateShellStrict(current, 1e-5, out string violation))
            {
                Console.Error.WriteLine(violation);
                return 6;
            }
            TraceTiming(timing, "execute validated");
            Dictionary<Face, List<Face>> map = current.GetRememberedMultiDictionary(original);
            // Clears inherited index tags first, so only faces derived from a tagged original
            // carry one. A face split into two pieces gives both pieces the same original index.
            foreach (Face f in current.Faces) f.UserData.Remove(FaceKey);
            foreach (KeyValuePair<Face, List<Face>> pair in map)
            {
                if (pair.Key.UserData.GetData(FaceKey) is not int originalFace) continue;
                foreach (Face cloned in pair.Value) cloned.UserData[FaceKey] = originalFace;
            }
            current.ForgetRememberedFaces();
            foreach (Edge e in current.Edges) (e.Curve3D as IGeoObject)?.UserData.Remove(EdgeKey);
            current.UserData[ShellKey] = original.UserData.GetData(ShellKey);
            result.GetActiveModel().Add(current);
        }
        return result.GetActiveModel().Count <= 0 || !result.WriteToFile(output) ? 7 : 0;
    }
}

/*
 * Runs a hole cut in a separate worker process, and also holds the worker's side of that job.
 * RunAsync writes the target solids, definition and locations into a temporary project. It then
 * starts the worker executable on that file, waits under a configurable timeout, and reads the cut
 * solids back in target order. Execute, on the worker side, checks the job and cuts each target,
 * either as a new group or by replaying an edited history from its stored baseline. It stores the
 * history on each result, writes the output, and reports failures through its exit code. Slot
 * admits one job at a time per host process.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Path = System.IO.Path;

namespace RalveLin {
  public static class HoleWorkerProcess {
    /// <summary>
    /// UserData keys shared by host and worker; the definition travels as its JSON, the locations
    /// as a serialized array.
    /// </summary>
    internal const string DefinitionKey = "CyneVia.Hole.Definition.v1";
    internal const string LocationsKey = "CyneVia.Hole.Locations.v1";
    internal const string BaseKey = "CyneVia.Hole.Base.v1";
    internal const string IdKey = "CyneVia.Hole.Id.v1";
    /// <summary>
    /// Tags each result with the index of its input solid so RunAsync can restore order and check
    /// the pairing; removed before returning.
    /// </summary>
    private const string TargetKey = "CyneVia.HoleWorker.Target";
    private static readonly SemaphoreSlim Slot = new SemaphoreSlim(1);

    internal static async Task<GeoObject.Solid[]> RunAsync(
        GeoObject.Solid[] snapshots, HoleLocation[] locations,
        HoleDefinition definition, CancellationToken cancellation,
        string editGroup = null) {
      string executable = Path.Combine(AppContext.BaseDirectory,
          "IxviToKernelWorker.exe");
      if (!File.Exists(executable)) throw new InvalidOperationException(
          "IxviToKernelWorker.exeが見つかりません。");
      // Taken before the try, so a cancelled wait never releases a slot it does not hold.
      await Slot.WaitAsync(cancellation);
      string root = Path.GetFullPath(Path.Combine(Path.GetTempPath(), "CyneVia-Holes"));
      // Each job gets a fresh folder under root, which the finally block deletes.
      string folder = Path.Combine(root, Guid.NewGuid().ToString("N"));
      Process child = null;
      try {
        Directory.CreateDirectory(folder);
        string input = Path.Combine(folder, "input.jdc");
        string output = Path.Combine(folder, "output.jdc");
        // Building the project and writing the file run on the thread pool.
        await Task.Run(() => {
          cancellation.ThrowIfCancellationRequested();
          Project project = Project.CreateSimpleProject();
          project.UserData[DefinitionKey] = definition.ToJson();
          project.UserData[LocationsKey] = JsonSerializer.Serialize(locations);
          if (editGroup != null)
            project.UserData["CyneVia.HoleWorker.EditGroup"] = editGroup;
          foreach (GeoObject.Solid snapshot in snapshots)
            project.GetActiveModel().Add(snapshot);
          if (!project.WriteToFile(input))
            throw new IOException("穴の計算データを保存できませんでした。");
        }, cancellation);
        cancellation.ThrowIfCancellationRequested();
        ProcessStartInfo startInfo = new ProcessStartInfo(executable) {
          UseShellExecute = false, CreateNoWindow = true, RedirectStandardError = true,
          RedirectStandardOutput = true,
          StandardErrorEncoding = System.Text.Encoding.UTF8,
          StandardOutputEncoding = System.Text.Encoding.UTF8
        };
        foreach (string argument in new[] { "holes-v1", input, output, "subtract" })
          startInfo.ArgumentList.Add(argument);
        child = Process.Start(startInfo) ?? throw new IOException("穴の計算を開始できませんでした。");
        // Both pipes are read while the child runs, so a full pipe buffer cannot stall it.
        Task<string> errorTask = child.StandardError.ReadToEndAsync();
        Task<string> stdout = child.StandardOutput.ReadToEndAsync();
        using CancellationTokenSource deadline = CancellationTokenSource.CreateLinkedTokenSource(cancellation);
        // Timeout in seconds from settings, default 120, clamped to 1 through 600.
        int seconds = Math.Clamp(Settings.GlobalSettings.GetIntValue(
            "Modeling.HoleTimeoutSeconds", 120), 1, 600);
        deadline.CancelAfter(TimeSpan.FromSeconds(seconds));
        try { await child.WaitForExitAsync(deadline.Token); }
        catch (OperationCanceledException) {
          Stop(child); await Task.WhenAll(errorTask, stdout);
          cancellation.ThrowIfCancellationRequested();
          throw new TimeoutException("穴の計算が制限時間を超えたため中止しました。配置と元の形状は保持しています。");
        }
        string error = await errorTask; await stdout;
        cancellation.ThrowIfCancellationRequested();
        // Worker error text is shown only when it has 1 to 499 characters; otherwise a generic
        // message is used.
        if (child.ExitCode != 0 || !File.Exists(output))
          throw new InvalidOperationException(error.Length is > 0 and < 500 ? error.Trim() : "穴を作成できませんでした。元の形状は保持しています。");
        return await Task.Run(() => {
          // Sorted by TargetKey, the results must number exactly as many as the snapshots and
          // carry indices 0 through n-1.
          GeoObject.Solid[] data = Project.ReadFromFile(output).GetActiveModel()
            .OfType<GeoObject.Solid>().OrderBy(s => (int)s.UserData.GetData(TargetKey)).ToArray();
          if (data.Length != snapshots.Length) throw new InvalidDataException("穴の計算結果の数が一致しません。");
          for (int i = 0; i < data.Length; i++) {
            if (data[i].UserData.GetData(TargetKey) is not int || (int)data[i].UserData.GetData(TargetKey) != i)
              throw new InvalidDataException("穴の計算対象が一致しません。");
            data[i].UserData.Remove(TargetKey);
            // Detach the results from the loaded project before handing them
            // to the caller.
            data[i].Owner = null;
            foreach (GeoObject.Shell shell in data[i].Shells) {
              shell.ForgetRememberedFaces();
              shell.RebindTopologyOwners();
            }
          }
          cancellation.ThrowIfCancellationRequested();
          return data;
        }, cancellation);
      } finally {
        // Kills a still-running child on every exit path, including exceptions.
        if (child != null) {
          Stop(child); child.Dispose();
        }
        // Only delete a direct child of the temporary root folder.
        if (Path.GetDirectoryName(Path.GetFullPath(folder)) == root) {
          try { Directory.Delete(folder, true); }
          catch (IOException) { }
          catch (UnauthorizedAccessException) { }
        }
        Slot.Release();
      }
    }

    /// <summary>
    /// Kills the whole process tree and waits up to 5 seconds; InvalidOperationException, as for an
    /// already exited process, is ignored.
    /// </summary>
    private static void Stop(Process process) {
      try { if (!process.HasExited) { process.Kill(true); process.WaitForExit(5000); } }
      catch (InvalidOperationException) { }
    }

    // The worker must never rewrite the settings observed by the host or by
    // concurrent hole jobs.
    public static int Execute(string input, string output) {
      // Exit codes: 0 written, 2 missing or out-of-range locations, 3 a target without locations,
      // 4 a cut or edit failure, 5 a tool out of reach, 6 output not written. Messages go to
      // stderr, which RunAsync may show.
      SettingsGlobalFileName.neverSaveGlobalSettings = true;
      Project project = Project.ReadFromFile(input);
      HoleDefinition definition = HoleDefinition.FromJson((string)project
          .UserData.GetData(DefinitionKey));
      HoleLocation[] locations = JsonSerializer.Deserialize<HoleLocation[]>(
          (string)project.UserData.GetData(LocationsKey));
      definition.Validate();
      GeoObject.Solid[] sources = project.GetActiveModel()
          .OfType<GeoObject.Solid>().ToArray();
      if (locations == null || locations.Length == 0 || locations.Any(
          l => l.Target < 0 || l.Target >= sources.Length)) return 2;
      BoundingCube[] bounds = sources.Select(s => s.GetBoundingCube()).ToArray();
      // Reject a hole whose tool cannot reach the material of its target.
      for (int i = 0; i < locations.Length; i++) {
        BoundingCube bound = bounds[locations[i].Target];
        BoundingCube hole = HoleGeometry.GetToolEnvelope(definition, locations[i], bound);
        // Bounds grow by max(1e-6, size times 1e-9) so a tool that only touches still counts; the
        // test is skipped when either box is empty or non-finite.
        bound.Expand(Math.Max(1e-6, bound.Size * 1e-9));
        if (!bound.IsEmpty && !hole.IsEmpty && double.IsFinite(bound.Size) &&
            double.IsFinite(hole.Size) && BoundingCube.Disjoint(bound, hole)) {
          Console.Error.WriteLine("穴 " + (i + 1) + " が対象の材料と交差していません。");
          return 5;
        }
      }
      string editGroup = project.UserData
          .GetData("CyneVia.HoleWorker.EditGroup") as string;
      string groupId = Guid.NewGuid().ToString("N");
      Project result = Project.CreateSimpleProject();
      try {
        // Every input solid must own at least one location, otherwise exit 3.
        for (int target = 0; target < sources.Length; target++) {
          HoleLocation[] owned = locations.Where(l => l.Target == target).ToArray();
          if (owned.Length == 0) return 3;
          GeoObject.Solid source = sources[target];
          HoleHistory history = HoleEditing.Read(source);
          // With a stored transform, the baseline is rebuilt through ReadGeometry before it is
          // compared or replayed.
          string baseline = source.UserData.GetData(BaseKey) as string;
          if (history != null && baseline != null &&
              source.UserData.ContainsData("CyneVia.Hole.Transform.v1"))
            baseline = HoleEditing.GeometrySnapshot(
                HoleEditing.ReadGeometry(source, baseline));
          // True only when the solid still equals what its stored history produced, so that
          // history may be extended or replayed.
          bool matches = history != null && baseline != null &&
              HistoryMatches(source, history, baseline);
          GeoObject.Solid edited;
          if (editGroup != null) {
            // A deleted or replaced hole is not editable in place.
            HoleGroup existing = history?.Groups?.FirstOrDefault(
                g => g.Id == editGroup);
            if (existing == null || (!matches &&
                !TryRebaseHoles(source, history, out baseline)))
              throw new InvalidOperationException(
                  "穴の壁や境界に別の形状加工がある、または穴の編集用形状を安全に復元できないため変更できません。現在の形状は保持しています。");
            // Only the definition changes; the group keeps its stored locations, and the job's
            // locations serve just the checks above. The whole history is replayed from the
            // baseline.
            existing.Definition = definition;
            edited = Replay(baseline, history);
          } else {
            // A solid that no longer matches its history starts a new one, with its current shape
            // as the baseline.
            if (!matches) { history = new HoleHistory(); baseline = HoleEditing.GeometrySnapshot(source); }
            HoleGroup group = new HoleGroup {
              Id = groupId, Definition = definition, Locations = owned
            };
            // The tool is sized from the base shape, as in Replay, so later replays reproduce it.
            BoundingCube baseBounds = (JsonSerialize.FromString(baseline) as GeoObject.Solid
                ?? throw new InvalidOperationException("穴の編集用形状を読み込めません。"))
                .GetBoundingCube();
            edited = Cut(source, group, baseBounds);
            history.Groups.Add(group);
          }
          edited.CopyAttributes(source);
          GeoObject.Solid[] updated = [edited];
          // The edit baseline is passed only when an existing group was edited.
          SheetMetal.SheetMetalDevelopedEditing.UpdateAfterMachining(source,
              updated, editGroup == null ? null : JsonSerialize
                  .FromString(baseline) as GeoObject.Solid);
          edited = updated[0];
          HoleEditing.Store(edited, history, baseline);
          edited.UserData[TargetKey] = target;
          result.GetActiveModel().Add(edited);
        }
      }
      catch (InvalidOperationException exception) {
        Console.Error.WriteLine(exception.Message);
        return 4;
      }
      return result.WriteToFile(output) ? 0 : 6;
    }

    /// <summary>
    /// Uses the stored result geometry when present, otherwise a replay; any exception counts as a
    /// mismatch.
    /// </summary>
    internal static bool HistoryMatches(GeoObject.Solid source, HoleHistory history,
        string baseline) {
      try {
        string result = source.UserData.GetData("CyneVia.Hole.Result.v1") as string;
        GeoObject.Solid saved = result == null ? Replay(baseline, history)
            : HoleEditing.ReadGeometry(source, result);
        return HoleEditing.Unchanged(source, saved);
      } catch (Exception) { return false; }
    }

    // Remove the hole faces from the edited body and accept the remainder as
    // the new base only if replaying the history reproduces the body.
    private static bool TryRebaseHoles(GeoObject.Solid source,
        HoleHistory history, out string baseline) {
      baseline = null;
      string result = source.UserData.GetData("CyneVia.Hole.Result.v1") as string;
      if (result == null) return false;
      try {
        GeoObject.Solid saved = HoleEditing.ReadGeometry(source, result);
        // TryAdapt fits the history to holes that slid and returns every hole face it matched;
        // those faces are then removed shell by shell.
        if (!HoleThickness.TryAdapt(source, saved, history, out HashSet<GeoObject.Face>
            holeFaces)) return false;
        List<GeoObject.Shell> changed = [];
        foreach (GeoObject.Shell shell in source.Shells) {
          GeoObject.Face[] faces = shell.Faces.Where(holeFaces.Contains).ToArray();
          // Keep shells without hole faces unchanged.
          GeoObject.Shell part = faces.Length == 0
              ? (GeoObject.Shell)shell.Clone()
              : new RemoveFaces(shell, faces).Result();
          if (part == null) return false;
          changed.Add(part);
        }
        GeoObject.Solid candidate = (GeoObject.Solid)source.Clone();
        candidate.SetShells(changed.ToArray());
        // The stripped body must be a strictly valid solid whose replay reproduces the source
        // before it becomes the baseline.
        if (!GeoObject.BRepDiagnostics.ValidateSolidStrict(candidate,
            1e-6, out _)) return false;
        string snapshot = HoleEditing.GeometrySnapshot(candidate);
        if (!HoleEditing.Unchanged(source,
            Replay(snapshot, history))) return false;
        baseline = snapshot;
        return true;
      } catch (Exception) { return false; }
    }

    /// <summary>
    /// Bounds come once from the baseline, so every group's tools are sized as when Execute first
    /// cut them.
    /// </summary>
    internal static GeoObject.Solid Replay(string baseline, HoleHistory history) {
      GeoObject.Solid current = JsonSerialize.FromString(baseline)
          as GeoObject.Solid ?? throw new InvalidOperationException(
          "穴の編集用形状を読み込めません。");
      BoundingCube bounds = current.GetBoundingCube();
      foreach (HoleGroup group in history.Groups)
        current = Cut(current, group, bounds);
      return current;
    }

    private static GeoObject.Solid Cut(GeoObject.Solid current,
        HoleGroup group, BoundingCube bounds) {
      HoleDefinition definition = group.Definition;
      // The volume tolerance scales with hole and model: diameter 10 and size 200 give max(1e-7,
      // min(1e-4, 2e-4)) = 1e-4.
      double epsilon = Math.Max(1e-7, Math.Min(definition.Diameter * 1e-5,
          bounds.Size * 1e-6));
      double before = current.Volume(epsilon);
      for (int i = 0; i < group.Locations.Length; i++) {
        GeoObject.Solid tool = HoleGeometry.MakeTool(definition, group.Locations[i], bounds);
        if (!GeoObject.BRepDiagnostics.ValidateSolidStrict(tool, 1e-6, out string error))
          throw new InvalidOperationException("穴工具の境界を構成できませんでした。");
        GeoObject.Solid[] parts = GeoObject.Solid.Subtract(current, tool);
        // Each subtraction must yield exactly one new, strictly valid solid.
        if (parts == null || parts.Length != 1 ||
            ReferenceEquals(parts[0], current) ||
            !GeoObject.BRepDiagnostics.ValidateSolidStrict(parts[0], 1e-6, out error))
          throw new InvalidOperationException("穴 " + (i + 1) +
              " を作成できません。位置・方向・寸法を確認してください。元の形状は保持しています。");
        // A cut must remove more than max(1e-8, |before| times 1e-12); for a volume of 1e6 that is
        // 1e-6.
        double after = parts[0].Volume(epsilon);
        // Very large models retain a small floating-point margin; a genuine
        // extra cutter removes substantially more material.
        if (!double.IsFinite(after) || !(before - after >
            Math.Max(1e-8, Math.Abs(before) * 1e-12)))
          throw new InvalidOperationException("穴 " + (i + 1) + " が対象の材料と交差していません。");
        // Each location cuts the previous result, whose volume becomes the next reference.
        current = parts[0];
        before = after;
      }
      return current;
    }
  }
}

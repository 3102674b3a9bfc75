/*
 * Runs one of several sample CAD tools, chosen by the operation string, against the workspace API.
 * ExecuteAsync checks that the host exposes workspace calls, then routes the request. Only the
 * block tally skips the selection check; every other tool needs a selection of at most 1,000
 * entities. Each tool collects input through the IToolUi, validates it, sometimes asks for
 * confirmation, and then sends one edit, selection change or report. Requests carry the document
 * id and revision that were read first, and a document-changed conflict, a locked layer or a
 * cancellation is returned as a message rather than thrown. Duplicate detection and measurement
 * formatting are handed off to ToolGeometry.
 */
using System.Globalization;
using System.Collections;
using System.Linq;
using System.Text;
using System.Text.Json;
using CyneVia.Api;

namespace Customization.Sample;

/// <summary>
/// The operation string is fixed for the instance and picks the tool; every dialog, confirmation
/// and report goes through ui.
/// </summary>
public sealed class ToolCommand(string operation, IToolUi ui) : IAddinCommand
{
    /// <summary>
    /// Pairs a geometry-query row's entity info with its text definition, so later steps can look
    /// up the original content by entity id.
    /// </summary>
    private sealed record TextItem(EntityInfo Entity, TextDefinition Text);
    /// <summary>
    /// Result with an empty message, returned once a tool has already reported to the user or
    /// finished.
    /// </summary>
    private static readonly CommandResult Done = new(string.Empty);
    /// <summary>
    /// Parses dialog values with the invariant culture so the decimal point reads the same in any
    /// locale; a missing key or non-numeric text throws.
    /// </summary>
    private static double Number(Dictionary<string, string> values, string key) =>
        double.Parse(values[key], CultureInfo.InvariantCulture);
    /// <summary>
    /// Defaults allow ±1,000,000 with 3 decimals; passing decimals 0 makes the field integral,
    /// which the long.Parse calls later rely on.
    /// </summary>
    private static InputField Numeric(string key, string label, string value,
        decimal min = -1_000_000, decimal max = 1_000_000, int decimals = 3) =>
        new(key, label, value, null, (decimal?)min, max, decimals);
    /// <summary>
    /// The first option is the default, so at least one value must be passed.
    /// </summary>
    private static InputField Choice(string key, string label, params string[] values) =>
        new(key, label, values[0], values);
    private static string[] Ids(IEnumerable<EntityInfo> items) => [.. items.Select(x => x.Id)];
    /// <summary>
    /// The hyphenated GUID serves as a fresh request id for selection changes and deletions.
    /// </summary>
    private static string NewId() => Guid.NewGuid().ToString("D");

    public async Task<CommandResult> ExecuteAsync(ICadApi api, CancellationToken ct)
    {
        // Hosts whose API object is not an ICadWorkspaceApi get a message instead of a failure.
        if (api is not ICadWorkspaceApi cad)
            return new("API 1.3以降のCyneVia本体が必要です。");
        try
        {
            // The block tally runs before the selection is read because it covers the whole model
            // space.
            if (operation is "blocks") { await Blocks(cad, ct); return Done; }
            // Only the first 1,000 entries are fetched, but Total reports the full count, so a
            // larger selection is refused below rather than handled in part.
            var selection = await api.GetSelectionAsync(0, 1_000, ct);
            if (selection.Total == 0)
                return new("先に対象の図形を選択してから実行してください。");
            if (selection.Total > 1_000)
                return new("このサンプルは一度に1000図形まで扱います。対象を絞ってください。");
            switch (operation)
            {
                // frame shares the text loading in TextTools before it branches away.
                case "number" or "replace" or "case" or "frame":
                    await TextTools(cad, selection, ct); break;
                case "array":
                    await Array(cad, selection, ct); break;
                case "similar":
                    await Similar(cad, selection, ct); break;
                case "duplicates":
                    await Duplicates(cad, selection, ct); break;
                case "bylayer":
                    // Only the colour argument is set, to byLayer; the other attribute slots are
                    // left null.
                    await cad.ExecuteOperationAsync(selection.Document.Operation(
                        "attributes.set", new SetAttributesParameters(Ids(selection.Entities),
                        null, new CadColor("byLayer", null), null, null)), ct); break;
                case "measure":
                    await Measure(cad, selection, ct); break;
                // This exception is not caught by the handlers below and reaches the caller.
                default: throw new InvalidOperationException("Unknown sample command.");
            }
            return Done;
        }
        catch (OperationCanceledException) { return new("中止しました。図面は変更していません。"); }
        catch (CadApiException ex) when (ex.Code is "revision_conflict" or "document_changed")
        { return new("処理中に図面が変更されました。選択を確認してもう一度実行してください。今回の変更は適用していません。"); }
        catch (CadApiException ex) when (ex.Code == "layer_locked")
        { return new("ロックされたレイヤーが対象に含まれています。レイヤーまたは選択を確認してください。変更は適用していません。"); }
    }

    private async Task TextTools(ICadWorkspaceApi cad, SelectionInfo selection, CancellationToken ct)
    {
        // Only entities of kind "Text" are used and others are dropped silently; the count must be
        // 1 to 100.
        var ids = Ids(selection.Entities.Where(e => e.Kind == "Text"));
        if (ids.Length is < 1 or > 100)
        { ui.Report("文字", "選択には通常の文字を1～100個含めてください。文字以外は対象外です。"); return; }
        var doc = selection.Document;
        var query = await cad.QueryAsync(new(doc.Id, doc.Revision, "geometry", ids), ct);
        // Each row must carry entity and geometry.text properties, or GetProperty throws.
        var texts = query.Data.EnumerateArray().Select(x => new TextItem(
            JsonSerializer.Deserialize<EntityInfo>(x.GetProperty("entity"), LocalProtocol.Json),
            JsonSerializer.Deserialize<TextDefinition>(
                x.GetProperty("geometry").GetProperty("text"), LocalProtocol.Json))).ToArray();
        if (operation == "frame")
        {
            await Frames(cad, doc, texts, ct);
            return;
        }
        // Capabilities are checked only after the frame branch, because frames use geometry.create
        // rather than text.update.
        var capability = await cad.GetCapabilitiesAsync(ct);
        if (!capability.Operations.Any(x => x.Name == "text.update"))
        { ui.Report("文字", "書式を保持した文字編集にはAPI 1.3以降の本体が必要です。"); return; }
        TextUpdate[] updates;
        if (operation == "number")
        {
            var values = ui.Ask("文字連番", $"通常の文字 {texts.Length}個に連番を設定します。位置・書式は保持します。",
                Numeric("start", "開始番号", "1", -1_000_000, 1_000_000, 0),
                Numeric("step", "増分", "1", -1_000_000, 1_000_000, 0),
                new("prefix", "番号の前の文字", ""), new("suffix", "番号の後の文字", ""),
                Choice("sort", "順序（WCS）", "Xの小さい順", "Yの大きい順", "APIの選択一覧順"),
                Choice("mode", "既存文字への適用", "全体を置換", "先頭に追加", "末尾に追加"));
            if (values is null) return;
            // X order sorts left to right and puts the higher one first when X is equal; the third
            // choice keeps the query order.
            var ordered = (values["sort"] switch
            {
                "Xの小さい順" => texts.OrderBy(t => t.Text.Location.X).ThenByDescending(t => t.Text.Location.Y),
                "Yの大きい順" => texts.OrderByDescending(t => t.Text.Location.Y).ThenBy(t => t.Text.Location.X),
                _ => texts.AsEnumerable()
            }).ToArray();
            var start = long.Parse(values["start"], CultureInfo.InvariantCulture);
            var step = long.Parse(values["step"], CultureInfo.InvariantCulture);
            updates = [.. ordered.Select((t, i) =>
            {
                // checked covers the multiply and the add, so a long overflow throws instead of
                // wrapping. Example: start 1, step 2, prefix "A" gives A1, A3, A5.
                var number = values["prefix"] + (checked(start + i * step)).ToString(CultureInfo.InvariantCulture) + values["suffix"];
                return new TextUpdate(t.Entity.Id, values["mode"] switch
                {
                    "先頭に追加" => number + t.Text.Content,
                    "末尾に追加" => t.Text.Content + number,
                    _ => number
                });
            })];
        }
        else if (operation == "replace")
        {
            var values = ui.Ask("文字置換", $"通常の文字 {texts.Length}個を対象に完全一致する部分を置換します。",
                new InputField("find", "検索する文字", ""), new InputField("replacement", "置換後の文字", ""));
            if (values is null) return;
            // An empty search string is refused, because string.Replace throws on an empty
            // oldValue.
            if (values["find"].Length == 0)
            { ui.Report("文字置換", "検索する文字を入力してください。"); return; }
            // Replaces every occurrence with a case-sensitive ordinal match.
            updates = [.. texts.Select(t => new TextUpdate(t.Entity.Id,
                t.Text.Content.Replace(values["find"], values["replacement"], StringComparison.Ordinal)))];
        }
        else
        {
            var values = ui.Ask("大文字・小文字", "英字など大文字・小文字を持つ文字を変換します。",
                Choice("mode", "変換", "大文字にする", "小文字にする"));
            if (values is null) return;
            updates = [.. texts.Select(t => new TextUpdate(t.Entity.Id,
                values["mode"] == "大文字にする" ? t.Text.Content.ToUpperInvariant() : t.Text.Content.ToLowerInvariant()))];
        }
        // Keeps only updates whose content differs from the original; Single assumes entity ids
        // are unique among the texts.
        var changed = updates.Where(u => texts.Single(t => t.Entity.Id == u.EntityId).Text.Content != u.Content).ToArray();
        if (changed.Length == 0)
        { ui.Report("文字", "変更対象はありません。"); return; }
        // One out-of-range result, such as a replace that empties a text, aborts the whole batch.
        if (changed.Any(u => u.Content.Length is < 1 or > 32_768))
        { ui.Report("文字", "変更後の文字数は1～32768文字にしてください。全て空になる置換はできません。"); return; }
        // The preview shows at most 8 pairs, each side cut to 70 characters by Shorten.
        var preview = string.Join("\r\n", changed.Take(8).Select(u =>
            Shorten(texts.Single(t => t.Entity.Id == u.EntityId).Text.Content) + " → " + Shorten(u.Content)));
        var body = $"{changed.Length}個の文字を変更します。1回の［元に戻す］で戻せます。\r\n\r\n"
            + preview + (changed.Length > 8 ? "\r\n…" : "");
        if (!ui.Confirm("文字の変更", body)) return;
        // All changes go in one operation, which is why the prompt says a single undo restores
        // them.
        await cad.ExecuteOperationAsync(doc.Operation("text.update", new UpdateTextParameters(changed)), ct);
    }

    private async Task Frames(ICadWorkspaceApi cad, DocumentInfo doc, TextItem[] texts,
        CancellationToken ct)
    {
        // Frames need the entity bounds, and the text must lie flat: both direction vectors need a
        // Z component within 1e-9.
        if (texts.Any(t => t.Entity.Bounds == null ||
            Math.Abs(t.Text.XDirection.Z) > 1e-9 || Math.Abs(t.Text.YDirection.Z) > 1e-9))
        { ui.Report("文字囲み", "WCS XY平面に平行な文字だけを選択してください。傾斜した3D文字は対象外です。"); return; }
        var values = ui.Ask("文字囲み", "文字の外接矩形に余白を加えます。囲みの色・層は現在の作図設定です。",
            Choice("shape", "囲みの形", "矩形", "円"),
            Numeric("margin", "余白（mm）", "1", 0.001m, 100_000));
        if (values is null) return;
        var margin = Number(values, "margin");
        var geometries = texts.Select(t =>
        {
            // Uses the entity's bounds, grown by the margin on every side.
            var b = t.Entity.Bounds!;
            var minX = b.Minimum.X - margin; var minY = b.Minimum.Y - margin;
            var maxX = b.Maximum.X + margin; var maxY = b.Maximum.Y + margin;
            // The frame sits at the text's insertion Z, not at the bounds' Z.
            var z = t.Text.Location.Z;
            // The rectangle is a closed four-corner polyline. The circle is centred on the grown
            // box with radius half its diagonal, so it passes through the corners. Example: a 12×6
            // box gives √180/2 ≈ 6.71.
            return values["shape"] == "矩形"
                ? new GeometryDefinition(null, null, null, new PolylineDefinition(
                    [new(minX, minY, z), new(maxX, minY, z), new(maxX, maxY, z),
                     new(minX, maxY, z)], true), null, null, null, null)
                : new GeometryDefinition(null, new CircleDefinition(
                    new((minX + maxX) / 2, (minY + maxY) / 2, z),
                    Math.Sqrt((maxX - minX) * (maxX - minX) + (maxY - minY) * (maxY - minY)) / 2, new(0, 0, 1)),
                    null, null, null, null, null, null);
        }).ToArray();
        // Every frame is created in one operation.
        await cad.ExecuteOperationAsync(doc.Operation("geometry.create", new CreateObjectsParameters(geometries)), ct);
    }

    private async Task Array(ICadWorkspaceApi cad, SelectionInfo selection, CancellationToken ct)
    {
        // The copy limit is 1000 / Total, which keeps copies times the selection at or under
        // 1,000. Example: 300 selected gives a maximum and default of 3, and 600 selected gives 1.
        // Total is at most 1,000 here, so the limit is at least 1.
        var values = ui.Ask("等間隔複写", $"{selection.Total}図形を複写します。元の図形は残します。距離はWCS基準です。",
            Numeric("x", "X間隔（mm）", "10", -1_000_000, 1_000_000),
            Numeric("y", "Y間隔（mm）", "0", -1_000_000, 1_000_000),
            Numeric("z", "Z間隔（mm）", "0", -1_000_000, 1_000_000),
            Numeric("count", "複写数（元の図形を除く）",
                Math.Min(3, 1000 / selection.Total).ToString(CultureInfo.InvariantCulture),
                1, 1000 / selection.Total, decimals: 0));
        if (values is null) return;
        var offset = new Point3(Number(values, "x"), Number(values, "y"), Number(values, "z"));
        // A zero offset would stack every copy on the original.
        if (offset.X == 0 && offset.Y == 0 && offset.Z == 0)
        { ui.Report("等間隔複写", "いずれかの間隔を0以外にしてください。"); return; }
        await cad.ExecuteOperationAsync(selection.Document.Operation("entities.array.linear",
            new LinearArrayParameters(Ids(selection.Entities), offset, (int)Number(values, "count"), false)), ct);
    }

    private async Task Similar(ICadWorkspaceApi cad, SelectionInfo selection, CancellationToken ct)
    {
        if (selection.Total != 1)
        { ui.Report("同種・同層選択", "基準にする図形を1個だけ選択してください。"); return; }
        var reference = selection.Entities[0];
        var doc = selection.Document;
        var matches = new List<string>();
        const int pageSize = 1000;
        // Model spaces over 100,000 objects are refused, which caps the scan at 100 pages of
        // 1,000.
        if (doc.ObjectCount > 100_000)
        { ui.Report("同種・同層選択", "このサンプルの検索範囲はモデル空間10万図形までです。"); return; }
        for (var offset = 0; offset < doc.ObjectCount; offset += pageSize)
        {
            var page = await cad.GetEntitiesAsync(new(doc.Id, doc.Revision, offset, pageSize), ct);
            // Kind and layer must match by exact string equality, so the reference entity also
            // matches when its page is read.
            matches.AddRange(page.Entities.Where(e => e.Kind == reference.Kind && e.Layer == reference.Layer).Select(e => e.Id));
            // Checked after each page: once matches pass 1,000, the scan stops and the selection
            // is left unchanged.
            if (matches.Count > 1000)
            { ui.Report("同種・同層選択", "一致する図形が1000個を超えるため、選択を変更しませんでした。"); return; }
        }
        await cad.SetSelectionAsync(new(doc.Id, doc.Revision, NewId(), [.. matches]), ct);
    }

    private async Task Duplicates(ICadWorkspaceApi cad, SelectionInfo selection, CancellationToken ct)
    {
        // The tolerance may range from 0.000001 to 1 mm, with 6 decimals.
        var values = ui.Ask("重複線整理", "選択した線分・円の全体重複だけを整理します。部分重複や異なる属性は残します。",
            Numeric("tolerance", "一致の許容差（mm）", "0.001", 0.000001m, 1, 6));
        if (values is null) return;
        var doc = selection.Document;
        var details = new List<EntityDetail>();
        var attributes = new List<AttributeInfo>();
        // Details and attributes are fetched in batches of 100 ids with the same revision.
        foreach (var batch in Ids(selection.Entities).Chunk(100))
        {
            details.AddRange((await cad.GetEntityDetailsAsync(new(doc.Id, doc.Revision, batch), ct)).Entities);
            attributes.AddRange((await cad.GetAttributesAsync(new(doc.Id, doc.Revision, batch), ct)).Items);
        }
        // ToolGeometry decides which ids are duplicates to delete.
        var delete = ToolGeometry.Duplicates(details, attributes, Number(values, "tolerance"));
        if (delete.Length == 0)
        { ui.Report("重複線整理", "整理対象はありません。ロック中の図形、円弧、ポリライン、部分重複は対象外です。"); return; }
        if (!ui.Confirm("重複線整理", $"重複した {delete.Length}図形を削除します。各組の1図形は残します。\r\n1回の［元に戻す］で復元できます。")) return;
        await cad.DeleteEntitiesAsync(new(doc.Id, doc.Revision, NewId(), delete), ct);
    }
    private async Task Blocks(ICadWorkspaceApi cad, CancellationToken ct)
    {
        // No selection is used, so the current document is read here.
        var doc = await cad.GetDocumentAsync(ct);
        var result = await cad.QueryAsync(new(doc.Id, doc.Revision, "blocks", []), ct);
        // Only blocks with at least one reference are kept, sorted by name in ordinal order.
        var blocks = result.Data.EnumerateArray().Where(x => x.GetProperty("references").GetInt32() > 0)
            .OrderBy(x => x.GetProperty("name").GetString(), StringComparer.Ordinal).ToArray();
        var text = new StringBuilder("モデル空間へ直接挿入した名前付きブロック\r\n入れ子の内部・紙空間・無名ブロックは含みません。\r\n\r\n名前\t個数\r\n");
        foreach (var item in blocks)
            text.AppendLine(item.GetProperty("name").GetString() + "\t" + item.GetProperty("references").GetInt32());
        // Reports the number of block names and the sum of their references.
        text.Append($"\r\n種類: {blocks.Length}\u3000合計: {blocks.Sum(x => x.GetProperty("references").GetInt32())}");
        // The raw row count, taken before the zero-reference filter, is compared with 1,000 to
        // warn that the list may be cut off.
        if (result.Data.GetArrayLength() >= 1000)
            text.Append("\r\n定義の取得上限1000件に達しました。この集計は一部の可能性があります。");
        ui.Report("ブロック集計", text.ToString());
    }

    private async Task Measure(ICadWorkspaceApi cad, SelectionInfo selection, CancellationToken ct)
    {
        // Measurement is limited to 100 entities.
        if (selection.Total > 100)
        { ui.Report("長さ・面積集計", "選択を100図形以内にしてください。"); return; }
        // The delegate uses the token supplied by WaitAsync, not ct, for every job call.
        var report = await ui.WaitAsync("長さ・面積集計", async token =>
        {
            JobInfo? job = null;
            try
            {
                job = await cad.StartOperationAsync(new(selection.Document.Operation("measure.geometry",
                    new MeasureParameters(Ids(selection.Entities), 0.001)), 120), token);
                // Polls every 150 ms until the job leaves the running state.
                while (job.State == "running")
                {
                    await Task.Delay(150, token);
                    job = await cad.GetJobAsync(job.Id, token);
                }
                // Any final state other than completed becomes a CadApiException. If its code
                // matches one handled in ExecuteAsync, it becomes a message; otherwise it
                // propagates.
                if (job.State != "completed")
                    throw new CadApiException(job.ErrorCode ?? "measurement_failed",
                        job.Message ?? "計測を完了できませんでした。");
                // Reads the first 100 rows of the job's values for the report.
                var page = await cad.GetJobDataAsync(new(job.Id, "values", 0, 100), token);
                return ToolGeometry.MeasureReport(page.Data);
            }
            finally
            {
                // If polling ended early while the job was still running, the job is cancelled.
                // CancellationToken.None keeps that cancel request from being cancelled itself.
                if (job is { State: "running" })
                    await cad.CancelJobAsync(job.Id, CancellationToken.None);
            }
        }, ct);
        ui.Report("長さ・面積集計", report);
    }
    /// <summary>
    /// Strings over 70 characters are cut to 70 and get an ellipsis.
    /// </summary>
    internal static string Shorten(string value) =>
        value.Length <= 70 ? value : value[..70] + "…";
}

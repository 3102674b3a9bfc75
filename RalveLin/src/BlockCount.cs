/*
 * Counts block references in a set of drawing objects and groups them into rows by source block
 * name and, optionally, by lookup parameter values. The rows can then be written out as CSV text
 * or drawn as a table block. Count walks each top-level input through Visit. Visit caches the row
 * set that one reference contributes, nested references included, keyed by definition, source and
 * state, and Merge folds that set into the running totals. CreateTable builds parts-list data,
 * widens its columns to fit their text and wraps the generated geometry in a block, while
 * InsertTable passes the result to an interactive action.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using RalveLin.GeoObject;
using RalveLin.Actions;

namespace RalveLin;

public sealed class BlockCountResult
{
	public IReadOnlyList<BlockCountRow> Rows { get; internal set; }
	public IReadOnlyList<string> Warnings { get; internal set; }
	/// <summary>
	/// With no rows the total is 0.
	/// </summary>
	public long Total => Rows.Sum(row => row.Count);
}

public static class BlockReferenceCounting
{
	public static BlockCountResult Count(
		IEnumerable<IGeoObject> objects, bool includeNested = true, bool groupByLookup = true)
	{
		// Reference equality means an object passed twice is counted once, and a null sequence
		// yields an empty set.
		var inputs = new HashSet<IGeoObject>(objects ?? Array.Empty<IGeoObject>(), ReferenceEqualityComparer.Instance);
		inputs.Remove(null);
		var warnings = new HashSet<string>(StringComparer.Ordinal);
		// Holds the definitions on the current recursion chain. Each one is removed in a finally
		// block, so siblings that reuse a definition are not reported as a cycle.
		var path = new HashSet<Block>(ReferenceEqualityComparer.Instance);
		// Cached row sets are shared by every reference with the same key, so Merge copies a row
		// when it first enters a target instead of adding the cached instance.
		var cache = new Dictionary<(Block Definition, Block Source, string State), Dictionary<string, BlockCountRow>>();

		void Merge(Dictionary<string, BlockCountRow> target, Dictionary<string, BlockCountRow> source)
		{
			foreach (var pair in source)
			{
				if (target.TryGetValue(pair.Key, out var row))
					row.Count = checked(row.Count + pair.Value.Count);
				else
					target.Add(pair.Key, pair.Value.Copy());
			}
		}

		void Visit(IGeoObject item, Dictionary<string, BlockCountRow> target, int depth)
		{
			// Hidden objects are skipped together with everything inside them.
			if (item == null || item is IGeoObjectImpl { IsVisibleInDocument: false }) return;
			if (depth > 128)
				throw new InvalidOperationException("ブロックの入れ子が深すぎるため集計できません（上限128段）。");
			if (item is BlockRef reference)
			{
				var definition = reference.ReferencedBlock ?? throw new InvalidOperationException("定義が見つからないブロック参照があるため集計できません。");
				if (!path.Add(definition))
					throw new InvalidOperationException($"ブロック「{definition.Name}」の参照が循環しているため集計できません。");
				try
				{
					// A null state becomes "", so null and empty states share one cache entry.
					var key = (definition, reference.DynamicSourceDefinition, reference.DynamicBlockState ?? "");
					if (!cache.TryGetValue(key, out var result))
					{
						var sourceName = reference.DynamicSourceDefinition?.Name ?? definition.Name ?? "";
						string parameter = "", candidate = "", json = "";
						if (groupByLookup)
						{
							// Any non-null status means lookups cannot be read. The reference is
							// still counted under a placeholder, and the warning set keeps one
							// message per source name.
							if (reference.DynamicBlockStatus != null)
							{
								parameter = candidate = "（取得できません）";
								json = "unavailable";
								warnings.Add(sourceName + "：ルックアップの取得に対応していないため、候補名を分けずに集計しました。");
							}
							else
							{
								var lookup = reference.DynamicBlockValues.Where(value => value.Component == "Lookup")
									.OrderBy(value => value.Key, StringComparer.Ordinal).ToArray();
								parameter = string.Join(" / ", lookup.Select(value => value.Label));
								// A single lookup with value A gives the candidate A, while
								// lookups labelled W and H give "W=600 / H=900". Sorting by key
								// keeps this order stable.
								candidate = string.Join(" / ", lookup.Select(value => lookup.Length == 1 ? value.Value : $"{value.Label}={value.Value}"));
								json = JsonSerializer.Serialize(lookup.Select(value => new[] { value.Key, value.Label, value.Value }));
							}
						}
						// Serializing the name together with the lookup triples keeps names that
						// contain separators from colliding. With groupByLookup off, json stays
						// "", so all references to one source share a row.
						var groupKey = JsonSerializer.Serialize(new[] { sourceName, json });
						result = new Dictionary<string, BlockCountRow>(StringComparer.Ordinal)
						{
							[groupKey] = new BlockCountRow
							{
								BlockName = string.IsNullOrEmpty(sourceName) ? "（名前なし）" : sourceName,
								LookupParameter = parameter, LookupName = candidate, Count = 1
							}
						};
						// The check and the walk both read `EvaluatedDefinition`, which
						// reflects the dynamic state of this
						// reference.
						if (includeNested && reference.EvaluatedDefinition.Children.Any(child => child is Block or BlockRef))
						{
							foreach (var child in reference.EvaluatedDefinition.Children)
								Visit(child, result, depth + 1);
						}
						// The entry is stored only after the children are walked, and Count starts
						// at 1 for the reference itself.
						cache.Add(key, result);
					}
					Merge(target, result);
				}
				finally
				{
					path.Remove(definition);
				}
			}
			else if (item is Block definition)
			{
				if (!path.Add(definition))
					throw new InvalidOperationException("ブロックの参照が循環しているため集計できません。");
				// A bare definition adds no row of its own, only rows for the references it
				// contains.
				try { foreach (var child in definition.Children) Visit(child, target, depth + 1); }
				finally { path.Remove(definition); }
			}
		}

		var rows = new Dictionary<string, BlockCountRow>(StringComparer.Ordinal);
		foreach (var item in inputs)
		{
			// The seen set stops the walk if an ownership chain loops.
			var seen = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
			IGeoObject owner = item.Owner as IGeoObject;
			while (owner != null && seen.Add(owner) && !inputs.Contains(owner)) owner = owner.Owner as IGeoObject;
			// An item is visited only when none of its owners is also an input, so a reference
			// inside a selected block is not counted twice.
			if (owner == null || !inputs.Contains(owner)) Visit(item, rows, 0);
		}
		return new BlockCountResult
		{
			Rows = rows.Values.OrderBy(row => row.BlockName, StringComparer.CurrentCulture)
				.ThenBy(row => row.LookupName, StringComparer.CurrentCulture).ToArray(),
			Warnings = warnings.OrderBy(w => w, StringComparer.CurrentCulture).ToArray()
		};
	}

	public static string CreateCsv(BlockCountResult result)
	{
		// Every field is wrapped in quotes with inner quotes doubled, and null becomes an empty
		// field.
		string Quote(string text) => "\"" + (text ?? "").Replace("\"", "\"\"") + "\"";
		if (result == null) throw new ArgumentNullException(nameof(result));
		var csv = new StringBuilder("ブロック名,ルックアップ,候補名,個数\r\n");
		foreach (var row in result.Rows)
			csv.Append(Quote(row.BlockName)).Append(',').Append(Quote(row.LookupParameter)).Append(',')
				.Append(Quote(row.LookupName)).Append(',').Append(row.Count.ToString(CultureInfo.InvariantCulture)).Append("\r\n");
		return csv.ToString();
	}

	public static Block CreateTable(
		BlockCountResult result, Model model, Plane plane, double paperTextHeight = 3)
	{
		if (result == null) throw new ArgumentNullException(nameof(result));
		if (!double.IsFinite(paperTextHeight) || paperTextHeight <= 0)
			throw new ArgumentOutOfRangeException(nameof(paperTextHeight));
		var table = new PartsListData
		{
			Title = "ブロック集計表", SynchronizeWithCallouts = false,
			PaperTextHeight = paperTextHeight, PaperRowHeight = paperTextHeight * 2.5,
			Columns = new List<PartsListColumnDefinition>
			{
				new PartsListColumnDefinition("BlockName", "ブロック名", paperTextHeight * 20, true),
				new PartsListColumnDefinition("LookupParameter", "ルックアップ", paperTextHeight * 16, true),
				new PartsListColumnDefinition("LookupName", "候補名", paperTextHeight * 24, true),
				new PartsListColumnDefinition("BlockCount", "個数", paperTextHeight * 8, true)
			}
		};
		foreach (var row in result.Rows)
		{
			var prepared = new PartsListRow { IsManual = true };
			prepared.SetValue("BlockName", row.BlockName);
			prepared.SetValue("LookupParameter", row.LookupParameter);
			prepared.SetValue("LookupName", row.LookupName);
			prepared.SetValue("BlockCount", row.Count.ToString(CultureInfo.InvariantCulture));
			table.Rows.Add(prepared);
		}
		// The total row fills only the name and count columns.
		var totalRow = new PartsListRow { IsManual = true };
		totalRow.SetValue("BlockName", "合計");
		totalRow.SetValue("BlockCount", result.Total.ToString(CultureInfo.InvariantCulture));
		table.Rows.Add(totalRow);
		foreach (var column in table.Columns)
		{
			var measure = Text.Construct();
			// The header is measured too, so a column is never narrower than its title. The width
			// is the measured extent plus padding of one text height on each side.
			foreach (var text in table.Rows.Select(row => row.GetValue(column.Variable)).Prepend(column.Header))
			{
				measure.Set(paperTextHeight * GeoVector.XAxis, paperTextHeight * GeoVector.YAxis, GeoPoint.Origin, "MS Gothic", text,
					System.Drawing.FontStyle.Regular, Text.AlignMode.Center, Text.LineAlignMode.Left);
				column.PaperWidth = Math.Max(column.PaperWidth,
					measure.GetExtent(Projection.FromTop, ExtentPrecision.Exact).Width + paperTextHeight * 2);
			}
		}
		// Placement is set before the geometry is generated from the table.
		table.SetPlacement(plane.Location, plane.DirectionX, plane.DirectionY);
		var block = Block.Construct();
		block.Name = table.Title;
		block.RefPoint = plane.Location;
		block.Set(PartsListOperations.CreateTableGeometry(table, model));
		return block;
	}

	public static void InsertTable(IFrame frame, BlockCountResult result, double paperTextHeight = 3)
	{
		// Nothing happens when there are no rows.
		if (frame == null || result == null || result.Rows.Count == 0) return;
		frame.SetAction(new ConstrBlockCountTable(result, paperTextHeight));
	}
}

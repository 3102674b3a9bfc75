/*
 * Holds the option objects used to edit dynamic block parameters, actions and lookup tables, plus
 * two pieces of logic. DynamicBlockSavePlan does its preparation in its constructor. When an
 * existing definition is being replaced, the constructor walks every model and the symbol list for
 * references to the old block and builds a replacement clone for each. Each clone carries over its
 * dynamic values, and a warning is recorded for any value the new definition rejects. Apply then
 * confirms the project still matches what was scanned, and swaps the definition and updates the
 * references inside one undo frame. DynamicLookupExpressions evaluates lookup-table cells, which
 * may be numbers or arithmetic over other columns of the same row. It returns the values and a
 * canonical key-based text of each cell, which Display turns back into labels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
	/// <summary>
	/// By default the second point lies 100 units along X in a plane with a Z normal and an X axis;
	/// ToString returns Label so lists can show the object directly.
	/// </summary>
	public sealed class DynamicParameterSettings
	{
		public string Label { get; set; } = "距離";
		public string Description { get; set; } = "";
		public int Id { get; set; }
		public DynamicParameterKind Kind { get; set; }
		public GeoPoint First { get; set; }
		public GeoPoint Second { get; set; } = new GeoPoint(100, 0, 0);
		public double? Minimum { get; set; }
		public double? Maximum { get; set; }
		public double? Increment { get; set; }
		public GeoVector PlaneNormal { get; set; } = GeoVector.ZAxis;
		public GeoVector PlaneXAxis { get; set; } = GeoVector.XAxis;
		public double[] Choices { get; set; } = [];
		public string SecondaryLabel { get; set; } = "";
		public double? SecondaryMinimum { get; set; }
		public double? SecondaryMaximum { get; set; }
		public double? SecondaryIncrement { get; set; }
		public double[] SecondaryChoices { get; set; } = [];
		public bool ShowInProperties { get; set; } = true;
		public bool ShowGrip { get; set; } = true;
		public bool IsPerpendicular { get; set; } = true;
		public string BaseStateName { get; set; } = "反転なし";
		public string FlippedStateName { get; set; } = "反転あり";
		public bool ChainActions { get; set; }
		public override string ToString() => Label;
	}

	/// <summary>
	/// Setters are internal, so only this assembly fills these; ToString returns Label for list
	/// display.
	/// </summary>
	public sealed class DynamicDefinitionItem
	{
		public int Id { get; internal set; }
		public string Kind { get; internal set; }
		public string Label { get; internal set; }
		public bool Editable { get; internal set; }
		public override string ToString() => Label;
	}

	/// <summary>
	/// A plan is applied at most once; the applied flag makes a second Apply throw.
	/// </summary>
	public sealed class DynamicBlockSavePlan
	{
		private readonly Project project;
		private readonly Block oldDefinition;
		private readonly Block definition;
		private readonly Model sourceModel;
		private readonly GeoObjectList sources;
		/// <summary>
		/// Each pair is the reference already in the project and the clone whose geometry is copied
		/// onto it in Apply; ReferenceCount counts both migrated references and ones that only
		/// repoint DynamicSourceDefinition.
		/// </summary>
		private readonly List<(BlockRef Old, BlockRef New)> updates = new();
		/// <summary>
		/// One entry per value the new definition refused; the entry number is the 1-based position
		/// of that reference among the collected updates.
		/// </summary>
		private readonly List<string> warnings = new();
		private bool applied;

		public IReadOnlyList<string> Warnings => warnings;
		public int ReferenceCount => updates.Count;
		public Block Definition => definition;

		internal DynamicBlockSavePlan(Project project, Block oldDefinition, Block definition, Model sourceModel, GeoObjectList sources)
		{
			this.project = project;
			this.oldDefinition = oldDefinition;
			this.definition = definition;
			this.sourceModel = sourceModel;
			this.sources = sources;
			// A brand-new definition has no existing references, so the scan is skipped and
			// updates stays empty.
			if (oldDefinition is null) return;
			// One visited set spans all models and symbols, so a block reached from several
			// references is scanned once and a self-referencing structure cannot recurse forever.
			HashSet<IGeoObject> visited = new();
			for (int i = 0; i < project.GetModelCount(); i++)
				foreach (IGeoObject go in project.GetModel(i))
					Collect(go, visited);
			foreach (IGeoObject go in project.SymbolList)
				Collect(go, visited);
		}

		public BlockRef Apply()
		{
			if (applied) throw new InvalidOperationException("この変更は反映済みです。");
			// Compared by identity: if the definition registered under that name was replaced
			// after the plan was built, the collected updates are stale, so Apply refuses.
			if (oldDefinition is not null && project.FindBlockDefinition(oldDefinition.Name) != oldDefinition)
				throw new InvalidOperationException("元の定義が変更されています。編集画面を開き直してください。");
			if (oldDefinition is null && project.FindBlockDefinition(definition.Name) is not null)
				throw new InvalidOperationException("同じ名前のブロックが既にあります。");
			// Every selected object must still be owned by sourceModel, and a missing sourceModel
			// is refused too, because these objects are removed and replaced below.
			if (sources.Count > 0 && (sourceModel is null || sources.Cast<IGeoObject>().Any(o => o.Owner != sourceModel)))
				throw new InvalidOperationException("元の選択図形が変更されています。");
			definition.UpdateAttributes(project);
			BlockRef? inserted = null;
			// The definition swap, the geometry copies and the insertion share one undo frame, so
			// a single undo reverts them together.
			using (project.Undo.UndoFrame)
			{
				if (oldDefinition is not null) project.RemoveBlockDefinition(oldDefinition);
				project.AddBlockDefinition(definition);
				// The object already in the model is updated from its clone instead of being
				// swapped out.
				foreach (var update in updates) update.Old.CopyGeometry(update.New);
				// Only when a new definition is made from a selection: the selection is replaced
				// by one reference that takes the attributes of the first selected object.
				if (oldDefinition is null && sources.Count > 0)
				{
					inserted = BlockRef.Construct(definition);
					inserted.CopyAttributes(sources[0]);
					Actions.BlockCommandOperations.ApplyInsertionAttributes(project, inserted);
					PartsListComponentData.InitializeBlockReferenceName(inserted);
					sourceModel.Remove(sources);
					ComponentNumbering.PrepareInsertion(sourceModel, [inserted]);
					sourceModel.Add(inserted);
				}
			}
			// This is set only after the frame completes, so an exception thrown inside leaves the
			// plan unapplied.
			applied = true;
			project.IsModified = true;
			// This is null unless a new reference was inserted.
			return inserted;
		}

		/// <summary>
		/// Depth-first walk that descends into the referenced block of every BlockRef and the
		/// children of every Block.
		/// </summary>
		private void Collect(IGeoObject go, HashSet<IGeoObject> visited)
		{
			if (!visited.Add(go)) return;
			if (go is BlockRef reference)
			{
				// Identity, not name, decides which references migrate.
				if (ReferenceEquals(reference.ReferencedBlock, oldDefinition))
				{
					// A clone is edited so that building the plan leaves the project untouched
					// until Apply.
					BlockRef replacement = (BlockRef)reference.Clone();
					replacement.ReferencedBlock = definition;
					// The replacement reads its parameters from the new definition, as a newly inserted reference does.
					if (definition.UserData[DynamicBlockDefinition.MetadataKey] is string) replacement.DynamicSourceDefinition = definition;
					// The state is cleared so the new definition starts from its own defaults; the
					// old values are read from the original reference.
					replacement.DynamicBlockState = null;
					Dictionary<string, string> state = new();
					DynamicBlockDefinition newDefinition = replacement.DynamicDefinition;
					Dictionary<string, string> previousValues = reference.DynamicBlockValues.ToDictionary(v => v.Key, v => v.Value);
					bool retainedChain = false;
					// When both definitions use parameter links, the whole chain state is carried
					// over in one call; if that call throws ArgumentException, the per-value copy
					// below runs instead.
					if (newDefinition.UsesParameterLinks && (reference.DynamicDefinition?.UsesParameterLinks ?? false))
					{
						try
						{
							state = newDefinition.RetainChainState(reference.ReadDynamicState());
							retainedChain = true;
						}
						catch (ArgumentException) { }
					}
					// Values are visited in the new definition's dependency order, so each one is
					// set after those it depends on, and each is matched by key to the old values.
					foreach (DynamicBlockValue oldValue in retainedChain ? Enumerable.Empty<DynamicBlockValue>() : newDefinition.ValuesInDependencyOrder(new Dictionary<string, string>()))
					{
						// Keys the old reference lacks and read-only values are skipped and keep
						// the new default.
						if (!previousValues.TryGetValue(oldValue.Key, out string? value) || oldValue.ReadOnly) continue;
						if (oldValue.Component is "Lookup" && !newDefinition.IsNameOnlyLookup(oldValue)) continue;
						// A refused value is not fatal; state keeps its previous content and a
						// warning is added. For example, while the third reference is being
						// handled, updates.Count is 2, so the warning reads "配置 3 / …" followed by
						// the label, the old value and the new value.
						try { state = newDefinition.Change(state, oldValue.Key, value, false, false); }
						catch (ArgumentException) { warnings.Add("配置 " + (updates.Count + 1) + " / " + oldValue.Label + ": " + value + " → " + oldValue.Value); }
					}
					replacement.DynamicBlockState = System.Text.Json.JsonSerializer.Serialize(state);
					updates.Add((reference, replacement));
				}
				else if (ReferenceEquals(reference.DynamicSourceDefinition, oldDefinition))
				{
					BlockRef source = (BlockRef)reference.Clone();
					source.DynamicSourceDefinition = definition;
					updates.Add((reference, source));
				}
				// The referenced block is scanned in every case, so references nested inside it
				// are also found.
				Collect(reference.ReferencedBlock, visited);
			}
			else if (go is Block block)
			{
				foreach (IGeoObject child in block.Children) Collect(child, visited);
			}
		}
	}

	/// <summary>
	/// Defaults are a column offset of 10, a distance multiplier of 1, the "XY" axis and the
	/// parameter's own base point.
	/// </summary>
	public sealed class DynamicActionSettings
	{
		public double RowOffset { get; set; }
		public double ColumnOffset { get; set; } = 10;
		public double AngleOffset { get; set; }
		public string Axis { get; set; } = "XY";
		public bool IncludeBasePoint { get; set; }
		public GeoPoint BasePoint { get; set; }
		public double DistanceMultiplier { get; set; } = 1;
		public bool UseParameterBase { get; set; } = true;
		public DynamicActionParameterTarget[] ParameterTargets { get; set; } = [];
	}

	public sealed class DynamicLookupInput
	{
		public string Key { get; internal set; }
		public string Label { get; internal set; }
		public override string ToString() => Label;
	}

	public sealed class DynamicLookupSettings
	{
		public int ActionId { get; set; }
		public int ParameterId { get; set; }
		public string UnmatchedName { get; set; } = "カスタム";
		public string[] InputKeys { get; set; } = [];
		public string[] Names { get; set; } = [];
		public double[][] Rows { get; set; } = [];
		public bool ReadOnly { get; set; }
		public string[]? NameMatchKeys { get; set; }
		public string[][]? Expressions { get; set; }
	}

	/// <summary>Calculates and displays arithmetic lookup-table cells.</summary>
	public static class DynamicLookupExpressions
	{
		/// <summary>
		/// Evaluates row-local cell references. Error says which dimension and why it cannot be used.
		/// </summary>
		public static double[][] Calculate(string[][] cells, string[] labels, string[] keys, out string[][] expressions)
		{
			// Keys must be unique and must pair one-to-one with labels; duplicate labels are
			// allowed here and rejected only when a cell actually names one.
			if (cells is null || labels is null || keys is null || keys.Length != labels.Length || keys.Distinct().Count() != keys.Length)
				throw new ArgumentException("ルックアップ表の列を確認してください。");
			if (keys.Length > 256) throw new ArgumentException("数式を使用する表は256列以内にしてください。");
			double[][] values = new double[cells.Length][];
			string[][] canonical = new string[cells.Length][];
			for (int row = 0; row < cells.Length; row++)
			{
				if (cells[row] is null || cells[row].Length != keys.Length)
					throw new ArgumentException("各行にすべての寸法・角度を入力してください。");
				canonical[row] = new string[keys.Length];
				values[row] = new double[keys.Length];
				// Per-column state for this row: 0 means not yet computed, 1 means being computed
				// and 2 means done. Example: with A = [B]+1 and B = [A]*2, resolving A marks A as
				// 1, resolving B then reaches A while it is still 1, and a cycle error is raised.
				byte[] state = new byte[keys.Length];
				// Columns already computed through a reference return their cached value instead
				// of being parsed again.
				for (int column = 0; column < keys.Length; column++)
					try { Resolve(column); }
					catch (ArgumentException e) { throw new ArgumentException((row + 1) + "行目「" + labels[column] + "」: " + e.Message, e); }
				double Resolve(int column)
				{
					if (state[column] == 2) return values[row][column];
					if (state[column] == 1) throw new ArgumentException("「" + labels[column] + "」を経由する循環参照です。");
					state[column] = 1;
					// The parser calls Resolve for references, so references stay within the
					// current row and results are memoized.
					Parser parser = new(cells[row][column], labels, keys, Resolve);
					values[row][column] = parser.Run();
					canonical[row][column] = parser.Canonical;
					state[column] = 2;
					return values[row][column];
				}
			}
			// Canonical cells contain no whitespace, hold numbers written as G17 and refer to
			// columns as [key].
			expressions = canonical;
			return values;
		}

		/// <summary>
		/// This reverses the canonical form. For example, with key "d1" and label "Width", "[d1]*2"
		/// becomes "[Width]*2"; a null expression gives "".
		/// </summary>
		public static string Display(string? expression, string[] keys, string[] labels)
		{
			if (expression is null) return "";
			for (int i = 0; i < keys.Length; i++)
				expression = expression.Replace("[" + keys[i] + "]", "[" + labels[i] + "]", StringComparison.Ordinal);
			return expression;
		}

		/// <summary>
		/// Recursive descent: Sum handles + and -, Product handles * and /, and Atom handles signs,
		/// parentheses, column names and numbers, which gives * and / priority. The builder records
		/// the canonical text as tokens are consumed.
		/// </summary>
		private sealed class Parser
		{
			private readonly string input;
			private readonly string[] labels, keys;
			private readonly Func<int, double> resolve;
			private readonly System.Text.StringBuilder builder = new();
			private int offset;
			private int nesting;
			internal Parser(string input, string[] labels, string[] keys, Func<int, double> resolve)
			{
				// × and ÷ are accepted as * and /, and a leading = is dropped, so "=2×3" evaluates
				// as 2*3.
				this.input = (input ?? "").Trim().Replace('×', '*').Replace('÷', '/');
				if (this.input.StartsWith("=", StringComparison.Ordinal)) this.input = this.input[1..];
				if (this.input.Length == 0 || this.input.Length > 2048)
					throw new ArgumentException("数値または2048文字以内の数式を入力してください。");
				this.labels = labels;
				this.keys = keys;
				this.resolve = resolve;
			}
			internal double Run()
			{
				double value = Sum();
				White();
				// Text left over after a complete sum is an error; "2 3" reads 2 and then stops at
				// "3".
				if (offset != input.Length) throw new ArgumentException("「" + input[offset..] + "」を読み取れません。使用できる演算は + - * / と括弧です。");
				return Finite(value);
			}
			internal string Canonical => builder.ToString();
			private void White() { while (offset < input.Length && char.IsWhiteSpace(input[offset])) offset++; }
			/// <summary>
			/// Skipped whitespace is never echoed to the builder, so the canonical text has none.
			/// </summary>
			private bool Take(char c) { White(); if (offset >= input.Length || input[offset] != c) return false; offset++; builder.Append(c); return true; }
			private double Sum()
			{
				double value = Product();
				while (true)
				{
					// The left-to-right loop makes the operators left-associative: 10-3-2 gives 5.
					if (Take('+')) value = Finite(value + Product());
					else if (Take('-')) value = Finite(value - Product());
					else return value;
				}
			}
			private double Product()
			{
				double value = Atom();
				while (true)
				{
					if (Take('*')) value = Finite(value * Atom());
					else if (Take('/'))
					{
						double divisor = Atom();
						// Only an exact zero divisor is rejected; every intermediate result also
						// passes Finite, so overflow to infinity is rejected as well.
						if (divisor == 0) throw new ArgumentException("0で割ることはできません。");
						value = Finite(value / divisor);
					}
					else return value;
				}
			}
			private double Atom()
			{
				// Counts active Atom calls to cap the recursion from chained signs or parentheses
				// at 128; the finally block undoes the count on both return and throw.
				if (++nesting > 128) throw new ArgumentException("数式の括弧・符号が深すぎます。");
				try
				{
					White();
					if (Take('+')) return Atom();
					if (Take('-')) return -Atom();
					if (Take('('))
					{
						double value = Sum();
						if (!Take(')')) throw new ArgumentException("閉じ括弧 ) がありません。");
						return value;
					}
					White();
					// The bracket form lets a name contain operators or spaces. It matches either
					// a key or a label exactly, and Distinct keeps a column that matches both ways
					// from being counted twice.
					if (offset < input.Length && input[offset] == '[')
					{
						int close = input.IndexOf(']', offset + 1);
						if (close < 0) throw new ArgumentException("列名の閉じ括弧 ] がありません。");
						string name = input[(offset + 1)..close];
						offset = close + 1;
						int[] explicitMatch = keys.Select((k, i) => (k, i)).Where(p => p.k == name || labels[p.i] == name).Select(p => p.i).Distinct().ToArray();
						return Reference(explicitMatch, name);
					}
					// Without brackets, any non-empty label that begins the remaining input
					// matches and the longest one wins. With labels "L" and "L2", "L2*3" reads L2
					// and leaves "*3"; keys are only matched inside brackets.
					var matches = labels.Select((name, index) => (name, index)).Where(p => p.name.Length > 0 && input.AsSpan(offset).StartsWith(p.name.AsSpan(), StringComparison.Ordinal)).OrderByDescending(p => p.name.Length).ToArray();
					if (matches.Length > 0)
					{
						string name = matches[0].name;
						offset += name.Length;
						// Every column sharing that longest label is passed on, so duplicate
						// labels are reported.
						return Reference(matches.Where(p => p.name == name).Select(p => p.index).ToArray(), name);
					}
					// This scans digits and dots, then an optional exponent; invariant-culture
					// parsing then rejects forms such as "1.2.3".
					int start = offset;
					while (offset < input.Length && (char.IsDigit(input[offset]) || input[offset] is '.')) offset++;
					if (offset < input.Length && input[offset] is 'e' or 'E')
					{
						offset++; if (offset < input.Length && input[offset] is '+' or '-') offset++;
						while (offset < input.Length && char.IsDigit(input[offset])) offset++;
					}
					if (start == offset || !double.TryParse(input[start..offset], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double number))
						throw new ArgumentException("数値またはこの表の列名を指定してください。記号を含む列名は [列名] と記入できます。");
					// G17 text parses back to the same double.
					builder.Append(number.ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
					return Finite(number);
				}
				finally { nesting--; }
			}
			private double Reference(int[] matches, string name)
			{
				// Exactly one column must match; the canonical text then names it by key, not by
				// label.
				if (matches.Length != 1) throw new ArgumentException(matches.Length == 0 ? "列「" + name + "」がありません。" : "列名「" + name + "」が重複しています。パラメーター名を区別してください。");
				builder.Append('[').Append(keys[matches[0]]).Append(']');
				return resolve(matches[0]);
			}
			private static double Finite(double number) => double.IsFinite(number) ? number : throw new ArgumentException("計算結果が数値の範囲を超えています。");
		}
	}

	public sealed class DynamicFaceActionSettings
	{
		public GeoPoint Origin { get; set; }
		public GeoVector Direction { get; set; } = GeoVector.XAxis;
		public double Multiplier { get; set; } = 1;
	}

	public sealed class DynamicPlacementParameter
	{
		public int Id { get; internal set; }
		public string Label { get; internal set; }
		public bool IsAlignment { get; internal set; }
		public bool IsPerpendicular { get; internal set; }
		public bool ShowGrip { get; internal set; }
		public GeoPoint Location { get; internal set; }
		public GeoVector Direction { get; internal set; }
	}

	public sealed partial class DynamicBlockValue
	{
		public string Key { get; internal set; }
		public string Label { get; internal set; }
		public string? Description { get; internal set; }
		public string Value { get; internal set; }
		internal System.Text.Json.JsonElement Parameter;
		internal string Component;
		internal System.Text.Json.JsonElement Limits;
		public bool IsAngle { get; internal set; }
		internal bool ReadOnly;
		/// <summary>
		/// This is true unless the parameter's "ShowProperties" text is exactly "False".
		/// </summary>
		internal bool ShowInProperties => DynamicBlockDefinition.Text(Parameter, "ShowProperties") != "False";
		public string[] Choices { get; internal set; } = [];
	}
}

/*
 * Holds one application's extended entity data: a name, a schema version and an ordered list of
 * group-code/value pairs. Every Add, whether direct or through the typed helpers, normalizes the
 * value for its code and throws on rejection. Stored values therefore take a fixed shape, such as
 * double[3] for coordinates or uppercase hex text for handles. Validate rechecks the name, the
 * version, each record and the nesting of brace control strings. Clone and the JSON reader copy
 * arrays and lists, and the JSON form keeps codes and values as two parallel arrays.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace RalveLin.DXF
{
	/// <summary>
	/// 拡張データの保持クラス
	/// </summary>
	[Serializable]
	public class ExtendedEntityData : IJsonSerialize, ICloneable
	{
		/// <summary>
		/// アプリケーション名
		/// </summary>
		public string ApplicationName { get; set; }

		/// <summary>
		/// [アプリ用]スキーマ
		/// </summary>
		public int SchemaVersion { get; set; }

		/// <summary>
		/// Order matters and duplicate codes are allowed; values are in normalized form, except
		/// records read by SetObjectData that failed normalization.
		/// </summary>
		public List<KeyValuePair<int, object>> Data { get; private set; }

		/// <summary>
		/// コンストラクタ
		/// </summary>
		public ExtendedEntityData()
		{
			// ApplicationName stays null here, so Validate fails until it is set.
			Data = new List<KeyValuePair<int, object>>();
			SchemaVersion = 1;
        }

        /// <summary>
        /// The name is trimmed and checked by NormalizeApplicationName, which throws on bad input;
        /// a negative schema version also throws.
        /// </summary>
        public ExtendedEntityData(string applicationName, int schemaVersion = 1)
			: this()
		{
			ApplicationName = NormalizeApplicationName(applicationName);
			if (schemaVersion < 0) throw new ArgumentOutOfRangeException(nameof(schemaVersion));
			SchemaVersion = schemaVersion;
		}

		/// <summary>
		/// 追加
		/// </summary>
		public void Add(int code, object value)
		{
			// A rejected record throws before anything is appended, so Data is unchanged.
			if (!TryNormalizeRecord(code, value, out var normalized, out var error))
				throw new ArgumentException(error, nameof(value));
			Data.Add(new KeyValuePair<int, object>(code, normalized));
		}

		/// <summary>
		/// Each helper routes through Add with a fixed group code.
		/// </summary>
		public void AddString(string value) => Add(1000, value);
		public void AddControlString(string value) => Add(1002, value);
		public void AddBinary(byte[] value) => Add(1004, value);
		public void AddHandle(string value) => Add(1005, value);
		public void AddReal(double value) => Add(1040, value);
		public void AddDistance(double value) => Add(1041, value);
		public void AddScale(double value) => Add(1042, value);
		public void AddInt16(short value) => Add(1070, value);
		public void AddInt32(int value) => Add(1071, value);
		public void AddPoint(GeoPoint value) => Add(1010, value);
		public void AddWorldPoint(GeoPoint value) => Add(1011, value);
		public void AddDisplacement(GeoVector value) => Add(1012, value);
		public void AddDirection(GeoVector value) => Add(1013, value);

		/// <summary>
		/// Returns false with the first problem found, prefixing record problems with their index.
		/// </summary>
		public bool Validate(out string error)
		{
			try { NormalizeApplicationName(ApplicationName); }
			catch (Exception ex) { error = ex.Message; return false; }
			if (SchemaVersion < 0) { error = "XDATA schema version cannot be negative."; return false; }
			// Tracks brace nesting: e.g. {, {, }, } goes 1, 2, 1, 0 and passes; a leading } drops
			// to -1 and fails at once; an unclosed { leaves a nonzero depth at the end.
			int controlDepth = 0;
			for (int i = 0; i < Data.Count; i++)
			{
				var item = Data[i];
				if (!TryNormalizeRecord(item.Key, item.Value, out var normalized, out error))
				{
					error = "XDATA record " + i.ToString(CultureInfo.InvariantCulture) + ": " + error;
					return false;
				}
				if (item.Key == 1002)
				{
					controlDepth += string.Equals((string)normalized, "{", StringComparison.Ordinal) ? 1 : -1;
					if (controlDepth < 0) {
						error = "XDATA record " + i.ToString(CultureInfo.InvariantCulture) + ": control string '}' has no matching '{'.";
						return false;
					}
				}
			}
			if (controlDepth != 0) { error = "XDATA control string '{' has no matching '}'."; return false; }
			error = null;
			return true;
		}

		/// <summary>
		/// Values go through CloneValue, so arrays and lists in the copy are not the same instances
		/// as in this one.
		/// </summary>
		public ExtendedEntityData Clone()
		{
			var copy = new ExtendedEntityData {
				ApplicationName = ApplicationName,
				SchemaVersion = SchemaVersion
			};
			for (int i = 0; i < Data.Count; i++) {
				var item = Data[i];
				copy.Data.Add(new KeyValuePair<int, object>(item.Key, CloneValue(item.Value)));
			}
			return copy;
		}
		object ICloneable.Clone() => Clone();

		public void GetObjectData(IJsonWriteData data)
		{
			// Codes and values are written as two parallel arrays of equal length.
			var keys = new int[Data.Count];
			var values = new object[Data.Count];
			for (int i = 0; i < Data.Count; i++) { keys[i] = Data[i].Key; values[i] = Data[i].Value; }
			data.AddProperty("ApplicationName", ApplicationName);
			data.AddProperty("SchemaVersion", SchemaVersion);
			data.AddProperty("Keys", keys);
			data.AddProperty("Values", values);
		}
		public void SetObjectData(IJsonReadData data)
		{
			ApplicationName = data.GetStringProperty("ApplicationName");
			// A missing SchemaVersion reads as 0, unlike the constructor default of 1.
			SchemaVersion = data.HasProperty("SchemaVersion") ? data.GetIntProperty("SchemaVersion") : 0;
			Data.Clear();
			var keys = data.GetProperty<List<object>>("Keys");
			var values = data.GetProperty<List<object>>("Values");
			if (keys == null || values == null) return;
			// Entries beyond the shorter list are dropped and keys that can't convert to int are
			// skipped. Values that fail normalization are kept as read, and Validate reports them
			// later.
			int count = Math.Min(keys.Count, values.Count);
			for (int i = 0; i < count; i++) {
				int code;
				try { code = Convert.ToInt32(keys[i], CultureInfo.InvariantCulture); }
				catch { continue; }
				object value = CloneValue(values[i]);
				if (TryNormalizeRecord(code, value, out var normalized, out _))
					value = normalized;
				Data.Add(new KeyValuePair<int, object>(code, value));
			}
		}

		/// <summary>
		/// Example: "  MYAPP  " becomes "MYAPP"; null, blank, over 255 characters, a leading '$' or
		/// any control character throws ArgumentException.
		/// </summary>
		internal static string NormalizeApplicationName(string applicationName)
		{
			string trimmed = applicationName?.Trim();
			if (string.IsNullOrEmpty(trimmed)) throw new ArgumentException("XDATA application name is required.", nameof(applicationName));
			if (trimmed.Length > 255) throw new ArgumentException("XDATA application name cannot exceed 255 characters.", nameof(applicationName));
			if (trimmed[0] == '$') throw new ArgumentException("XDATA application name cannot start with '$'.", nameof(applicationName));
			for (int i = 0; i < trimmed.Length; i++)
				if (char.IsControl(trimmed[i])) throw new ArgumentException("XDATA application name cannot contain control characters.", nameof(applicationName));
			return trimmed;
		}

		/// <summary>
		/// Any conversion exception, such as an Int16 overflow for 1070 or non-numeric text for
		/// 1040, becomes a false result carrying the exception message.
		/// </summary>
		private static bool TryNormalizeRecord(int code, object value, out object normalized, out string error)
		{
			normalized = null; error = null;
			try {
				switch (code) {
				case 1000:
					// Null becomes an empty string; longer than 255 characters is rejected.
					normalized = Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty;
					if (((string)normalized).Length > 255) { error = "String records cannot exceed 255 characters."; return false; }
					return true;
				case 1002:
					normalized = Convert.ToString(value, CultureInfo.InvariantCulture)?.Trim();
					if (!string.Equals((string)normalized, "{", StringComparison.Ordinal) && !string.Equals((string)normalized, "}", StringComparison.Ordinal)) {
						error = "Control string record 1002 must be '{' or '}'.";
						return false;
					}
					return true;
				case 1004:
					byte[] bytes = value as byte[];
					// A list of numbers, as read from JSON, is accepted and converted byte by
					// byte; the result is copied and limited to 127 bytes.
					if (bytes == null && value is System.Collections.Generic.IList<object> objects) {
						bytes = new byte[objects.Count];
						for (int i = 0; i < objects.Count; i++) bytes[i] = Convert.ToByte(objects[i], CultureInfo.InvariantCulture);
					}
					if (bytes == null) { error = "Binary record 1004 requires a byte array."; return false; }
					if (bytes.Length > 127) { error = "Binary record 1004 cannot exceed 127 bytes; split larger values into multiple records."; return false; }
					normalized = (byte[])bytes.Clone();
					return true;
				case 1005:
					normalized = NormalizeHandle(value);
					return true;
				case 1010:
				case 1011:
					double[] point;
					if (!TryNormalizePoint(value, out point)) { error = "Coordinate records 1010 and 1011 require a GeoPoint or three numeric components."; return false; }
					normalized = point;
					return true;
				case 1012:
				case 1013:
					double[] vector;
					if (!TryNormalizeVector(value, out vector)) { error = "Vector records 1012 and 1013 require a GeoVector or three numeric components."; return false; }
					normalized = vector;
					return true;
				case 1040:
				case 1041:
				case 1042:
					// Codes 1040 to 1042 must be finite; NaN or infinity is rejected.
					normalized = Convert.ToDouble(value, CultureInfo.InvariantCulture);
					return IsFinite((double)normalized, out error);
				case 1070:
					normalized = Convert.ToInt16(value, CultureInfo.InvariantCulture);
					return true;
				case 1071:
					normalized = Convert.ToInt32(value, CultureInfo.InvariantCulture);
					return true;
				default:
					error = "Unsupported XDATA group code " + code.ToString(CultureInfo.InvariantCulture) + ".";
					return false;
				}
			} catch (Exception ex) { error = ex.Message; return false; }
		}

		private static string NormalizeHandle(object value)
		{
			// Text must parse as hexadecimal and is uppercased, e.g. " 1a2f " gives "1A2F".
			// Numbers are written as uppercase hex, e.g. 255 gives "FF", and a negative number
			// throws from the conversion.
			string text = value as string;
			if (text != null) {
				text = text.Trim();
				ulong ignored;
				if (text.Length == 0 || !ulong.TryParse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out ignored)) throw new ArgumentException("Handle record 1005 requires a hexadecimal string or an unsigned integer.");
				return text.ToUpperInvariant();
			}
			ulong number = Convert.ToUInt64(value, CultureInfo.InvariantCulture);
			return number.ToString("X", CultureInfo.InvariantCulture);
		}

		private static bool TryNormalizePoint(object value, out double[] result)
		{
			// GeoPoint and GeoVector values become a new double[3]; any non-finite component
			// fails.
			if (value is GeoPoint point) { result = new[] { point.x, point.y, point.z }; return result.All(IsFinite); }
			return TryNormalizeTriple(value, out result);
		}

		private static bool TryNormalizeVector(object value, out double[] result)
		{
			if (value is GeoVector vector) { result = new[] { vector.x, vector.y, vector.z }; return result.All(IsFinite); }
			return TryNormalizeTriple(value, out result);
		}

		/// <summary>
		/// Accepts double, float or object arrays and object lists with at least three items; items
		/// past the third are ignored.
		/// </summary>
		private static bool TryNormalizeTriple(object value, out double[] result)
		{
			result = null;
			if (value is double[] d && d.Length >= 3) result = new[] { d[0], d[1], d[2] };
			else if (value is float[] f && f.Length >= 3) result = new double[] { f[0], f[1], f[2] };
			else if (value is object[] o && o.Length >= 3) result = new[] {
				Convert.ToDouble(o[0], CultureInfo.InvariantCulture),
				Convert.ToDouble(o[1], CultureInfo.InvariantCulture),
				Convert.ToDouble(o[2], CultureInfo.InvariantCulture)};
			else if (value is System.Collections.Generic.IList<object> list && list.Count >= 3) result = new[] {
				Convert.ToDouble(list[0], CultureInfo.InvariantCulture),
				Convert.ToDouble(list[1], CultureInfo.InvariantCulture),
				Convert.ToDouble(list[2], CultureInfo.InvariantCulture)};
			return result != null && result.All(IsFinite);
		}

		private static bool IsFinite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);
		private static bool IsFinite(double value, out string error) {
			bool ok = IsFinite(value);
			error = ok ? null : "Numeric XDATA values must be finite.";
			return ok;
		}

		/// <summary>
		/// Arrays get a shallow copy, lists are rebuilt with each item cloned, ICloneable values
		/// use Clone, and anything else is returned as is.
		/// </summary>
		private static object CloneValue(object value) {
			if (value is Array array) return array.Clone();
			if (value is System.Collections.Generic.IList<object> list) return list.Select(CloneValue).ToList();
			var cloneable = value as ICloneable;
			return cloneable != null ? cloneable.Clone() : value;
		}
	}
}

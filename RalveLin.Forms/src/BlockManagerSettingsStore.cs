/*
 * Stores a list of user tabs and a UI-state object as JSON in Settings.GlobalSettings, under two
 * keys. Each value is saved as "base64:" followed by the Base64 of its UTF-8 text. Loading
 * decodes, deserializes and then normalizes; a decode or parse failure gives an empty list or a
 * default state instead of throwing. Saving normalizes, serializes, encodes and then calls
 * Settings.SaveGlobalSettings. Normalization drops blank, duplicate and "HOME" tabs, and replaces
 * non-finite, near-zero or out-of-range numbers with defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text;

namespace RalveLin.Forms
{
	/// <summary>
	/// Normalize rebuilds every tab with IsHome = false, so a loaded or saved tab never has IsHome
	/// set.
	/// </summary>
	internal sealed class BlockManagerLibraryTab
	{
		public string Name { get; set; } = string.Empty;
		public string RootPath { get; set; } = string.Empty;
		public bool IsHome { get; set; }
	}

	internal static class BlockManagerSettingsStore
	{
		private const string TabsSettingsKey = "BlockManager.TabsJson";
		private const string UiStateSettingsKey = "BlockManager.UiStateJson";
		private const string EncodedPayloadPrefix = "base64:";

		internal static List<BlockManagerLibraryTab> LoadUserTabs()
		{
			// A missing or blank setting decodes to an empty string, and Deserialize turns that
			// into an empty list.
			var payload = DecodePayload(Settings.GlobalSettings.GetStringValue(TabsSettingsKey, string.Empty));
			return Deserialize(payload);
		}

		internal static void SaveUserTabs(IEnumerable<BlockManagerLibraryTab> tabs)
		{
			var payload = Serialize(tabs);
			Settings.GlobalSettings.SetValue(TabsSettingsKey, EncodePayload(payload));
			// The settings are written to storage on every save, not batched.
			Settings.SaveGlobalSettings();
		}

		internal static BlockManagerUiState LoadUiState()
		{
			var payload = DecodePayload(Settings.GlobalSettings.GetStringValue(UiStateSettingsKey, string.Empty));
			if (string.IsNullOrWhiteSpace(payload)) return new BlockManagerUiState();

			try
			{
				var state = JsonSerializer.Deserialize<BlockManagerUiState>(payload);
				// A JSON literal null deserializes to null, and NormalizeUiState replaces it with
				// defaults.
				return NormalizeUiState(state);
			}
			catch
			{
				// Any parse or type mismatch falls back to a fresh default state.
				return new BlockManagerUiState();
			}
		}

		internal static void SaveUiState(BlockManagerUiState state)
		{
			var payload = JsonSerializer.Serialize(NormalizeUiState(state));
			Settings.GlobalSettings.SetValue(UiStateSettingsKey, EncodePayload(payload));
			Settings.SaveGlobalSettings();
		}

		private static string EncodePayload(string json)
		{
			// Empty JSON is stored as an empty string without the prefix, and DecodePayload reads
			// that back as empty.
			if (string.IsNullOrEmpty(json)) return string.Empty;
			return EncodedPayloadPrefix + Convert.ToBase64String(Encoding.UTF8.GetBytes(json));
		}

		/// <summary>
		/// Values without the prefix are treated as legacy text: each backslash followed by a raw
		/// backspace, form feed, newline, carriage return or tab becomes two backslashes plus the
		/// matching escape letter (backslash then LF becomes \\n).
		/// </summary>
		private static string DecodePayload(string value)
		{
			if (string.IsNullOrWhiteSpace(value)) return string.Empty;

			// Current format: Base64 wrapped UTF-8 JSON.
			if (value.StartsWith(EncodedPayloadPrefix, StringComparison.Ordinal))
			{
				try
				{
					// Convert.FromBase64String throws FormatException on malformed input, and the
					// catch turns that into an empty payload.
					var bytes = Convert.FromBase64String(value.Substring(EncodedPayloadPrefix.Length));
					return Encoding.UTF8.GetString(bytes);
				}
				catch
				{
					return string.Empty;
				}
			}

			// Legacy format: escaped JSON text.
			return value
				.Replace("\\\b", "\\\\b", StringComparison.Ordinal)
				.Replace("\\\f", "\\\\f", StringComparison.Ordinal)
				.Replace("\\\n", "\\\\n", StringComparison.Ordinal)
				.Replace("\\\r", "\\\\r", StringComparison.Ordinal)
				.Replace("\\\t", "\\\\t", StringComparison.Ordinal);
		}

		/// <summary>
		/// Normalizing first means the saved JSON never holds blank, reserved or duplicate names.
		/// </summary>
		internal static string Serialize(IEnumerable<BlockManagerLibraryTab> tabs)
		{
			var normalized = Normalize(tabs);
			return JsonSerializer.Serialize(normalized);
		}

		internal static List<BlockManagerLibraryTab> Deserialize(string json)
		{
			if (string.IsNullOrWhiteSpace(json)) return new List<BlockManagerLibraryTab>();

			try
			{
				// A JSON null gives a null list, which Normalize treats as empty.
				var tabs = JsonSerializer.Deserialize<List<BlockManagerLibraryTab>>(json);
				return Normalize(tabs);
			}
			catch
			{
				return new List<BlockManagerLibraryTab>();
			}
		}

		private static List<BlockManagerLibraryTab> Normalize(IEnumerable<BlockManagerLibraryTab> tabs)
		{
			var normalized = new List<BlockManagerLibraryTab>();
			// Names are compared case-insensitively under the current culture, so "Parts" and
			// "parts" collide and only the first one is kept.
			var usedNames = new HashSet<string>(StringComparer.CurrentCultureIgnoreCase);

			foreach (var tab in tabs ?? Enumerable.Empty<BlockManagerLibraryTab>())
			{
				// Null elements and null fields become null here and are skipped by the next
				// check. Kept values are stored trimmed.
				var name = tab?.Name?.Trim();
				var path = tab?.RootPath?.Trim();
				if (string.IsNullOrWhiteSpace(name) || string.IsNullOrWhiteSpace(path)) continue;
				// "HOME" is reserved, compared ordinal-ignore-case after trimming, so " home " is
				// dropped.
				if (string.Equals(name, "HOME", StringComparison.OrdinalIgnoreCase)) continue;
				if (!usedNames.Add(name)) continue;

				normalized.Add(new BlockManagerLibraryTab
				{
					Name = name,
					RootPath = path,
					IsHome = false
				});
			}

			return normalized;
		}

		private static BlockManagerUiState NormalizeUiState(BlockManagerUiState state)
		{
			// Always returns a new object, so the caller's instance is never modified.
			if (state == null) state = new BlockManagerUiState();
			return new BlockManagerUiState
			{
				ActiveTabName = string.IsNullOrWhiteSpace(state.ActiveTabName) ? "HOME" : state.ActiveTabName.Trim(),
				SelectedFolder = state.SelectedFolder?.Trim() ?? string.Empty,
				Explode = state.Explode,
				ScaleX = IsFiniteNonZero(state.ScaleX) ? state.ScaleX : 1.0,
				ScaleY = IsFiniteNonZero(state.ScaleY) ? state.ScaleY : 1.0,
				AngleOnScreen = state.AngleOnScreen,
				FixedAngleDegrees = double.IsFinite(state.FixedAngleDegrees) ? state.FixedAngleDegrees : 0.0,
				WindowOffsetX = state.WindowOffsetX,
				WindowOffsetY = state.WindowOffsetY,
				WindowWidth = NormalizeWindowDimension(state.WindowWidth),
				WindowHeight = NormalizeWindowDimension(state.WindowHeight)
			};
		}

		private static int NormalizeWindowDimension(int value)
		{
			// Sizes from 1 to 32768 are kept. Anything else, such as -5, 0 or 40000, becomes 0.
			if (value <= 0 || value > 32768) return 0;
			return value;
		}

		private static bool IsFiniteNonZero(double value)
		{
			// NaN, infinity, 0 and magnitudes like 1e-13 fail this check and fall back to 1.0.
			// Negative scales such as -2 are kept.
			return double.IsFinite(value) && Math.Abs(value) > 1e-12;
		}
	}
}

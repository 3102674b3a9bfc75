/*
 * Serializable UI state. Its defaults are the HOME tab, explode on, scales of 1, on-screen angle,
 * a zero fixed angle and zero offsets and size. BlockManagerSettingsStore returns these defaults
 * when loading fails.
 */
using System.Text.Json;

namespace RalveLin.Forms
{
	internal sealed class BlockManagerUiState
	{
		public string ActiveTabName { get; set; } = "HOME";
		public string SelectedFolder { get; set; } = string.Empty;
		public bool Explode { get; set; } = true;
		public double ScaleX { get; set; } = 1.0;
		public double ScaleY { get; set; } = 1.0;
		public bool AngleOnScreen { get; set; } = true;
		public double FixedAngleDegrees { get; set; } = 0.0;
		public int WindowOffsetX { get; set; }
		public int WindowOffsetY { get; set; }
		public int WindowWidth { get; set; }
		public int WindowHeight { get; set; }
	}
}

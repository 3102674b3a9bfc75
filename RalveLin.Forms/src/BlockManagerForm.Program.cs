using System.Drawing;
using System.Windows.Forms;

namespace RalveLin.Forms
{
	public partial class BlockManagerForm
	{
		/// <summary>
		/// Stores the window's state (tab, folder, insertion options, bounds) and the user tabs now, as closing it does;
		/// the main window calls this when it closes while the block manager is still open.
		/// </summary>
		public void SavePersistentState()
		{
			BlockManagerSettingsStore.SaveUserTabs(userTabs);
			Rectangle bounds = WindowState == FormWindowState.Normal ? Bounds : RestoreBounds;
			BlockManagerSettingsStore.SaveUiState(new BlockManagerUiState
			{
				ActiveTabName = tabs.SelectedTab?.Text ?? HomeTabName,
				SelectedFolder = folders.SelectedNode?.Tag as string ?? string.Empty,
				Explode = explode.Checked,
				ScaleX = ParseOr(scaleX, 1.0),
				ScaleY = ParseOr(scaleY, 1.0),
				AngleOnScreen = angleOnScreen.Checked,
				FixedAngleDegrees = ParseOr(fixedAngle, 0.0),
				WindowOffsetX = bounds.X,
				WindowOffsetY = bounds.Y,
				WindowWidth = bounds.Width,
				WindowHeight = bounds.Height,
			});
		}
	}
}

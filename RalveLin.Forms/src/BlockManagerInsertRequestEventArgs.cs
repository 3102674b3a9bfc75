/*
 * Immutable EventArgs holding the values passed to its constructor: a file name, an explode flag,
 * X and Y scale factors, an on-screen-angle flag and a fixed angle in degrees.
 */
using System;

namespace RalveLin.Forms
{
	public sealed class BlockManagerInsertRequestEventArgs : EventArgs
	{
		public BlockManagerInsertRequestEventArgs(
			string fileName,
			bool explode,
			double scaleX,
			double scaleY,
			bool angleOnScreen,
			double fixedAngleDegrees)
		{
			FileName = fileName;
			Explode = explode;
			ScaleX = scaleX;
			ScaleY = scaleY;
			AngleOnScreen = angleOnScreen;
			FixedAngleDegrees = fixedAngleDegrees;
		}

		public string FileName { get; }

		public bool Explode { get; }

		public double ScaleX { get; }

		public double ScaleY { get; }

		public bool AngleOnScreen { get; }

		public double FixedAngleDegrees { get; }
	}
}

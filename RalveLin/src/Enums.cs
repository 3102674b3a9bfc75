/*
 * Declares explicitly numbered enumerations for animation repetition, block attribute flags,
 * closed-contour dialog choices, dynamic block actions, parameters and target parts, and external
 * reference attachment and status.
 */
using System;

namespace RalveLin
{
	public enum AnimationRepeatMode
	{
		Once = 0,
		Infinite = 1,
		Count = 2,
	}

	/// <summary>
	/// Values are powers of two and combine, e.g. Hidden | Constant is 3; None means no flag is
	/// set.
	/// </summary>
	[Flags]
	public enum BlockAttributeFlags
	{
		None = 0,
		Hidden = 1,
		Constant = 2,
		Verify = 4,
		Preset = 8,
		LockPosition = 16,
		MultiLine = 32,
	}

	public enum ClosedContourDialogChoice
	{
		Close = 0,
		ConnectGaps = 1,
		RemoveOverlaps = 2,
	}

	public enum DynamicActionKind
	{
		Move = 0,
		Stretch = 1,
		Rotate = 2,
		Flip = 3,
		Scale = 4,
		Array = 5,
		PolarStretch = 6,
		FaceMove = 7,
		FaceOffset = 8,
		FaceRotate = 9,
		FaceCopy = 10,
		HoleDiameter = 11,
	}

	public enum DynamicParameterKind
	{
		Distance = 0,
		Rotation = 1,
		Flip = 2,
		Visibility = 3,
		XY = 4,
		Polar = 5,
		Lookup = 6,
		BasePoint = 7,
		Alignment = 8,
		Point = 9,
	}

	public enum DynamicParameterTargetPart
	{
		Whole = 0,
		First = 1,
		Second = 2,
		Both = 3,
	}

	public enum ExternalReferenceAttachmentType
	{
		Attach = 0,
		Overlay = 1,
	}

	public enum ExternalReferenceStatus
	{
		Loaded = 0,
		Unloaded = 1,
		Missing = 2,
		OutOfDate = 3,
		Error = 4,
	}
}

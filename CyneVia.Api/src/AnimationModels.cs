namespace CyneVia.Api;

/// <summary>A keyframe position for an animated solver value.</summary>
public sealed record AnimationKeyframe(double Time, double Position, bool ToCurveEnd = false);

/// <summary>Keyframes assigned to one solver value.</summary>
public sealed record AnimationTrack(string Drive, AnimationKeyframe[] Keys);

/// <summary>Parameters for creating or updating an animation schedule.</summary>
public sealed record AnimationScheduleParameters(string Name, AnimationTrack[] Tracks, string Mode = "upsert");

/// <summary>Parameters for controlling animation playback in a view.</summary>
public sealed record AnimationControlParameters(
    string View,
    string Action,
    string? Schedule = null,
    double Start = 0,
    double? End = null,
    double? Speed = null);

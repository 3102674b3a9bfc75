namespace CyneVia.Automation;

/// <summary>A face reference with the labels on that face (surfaceLabels query entries).</summary>
internal sealed record FaceLabels<TFace, TLabels>(TFace Face, TLabels Labels);

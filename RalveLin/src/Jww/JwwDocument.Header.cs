/*
 * Defines the drawing-wide header settings and the entity types that a drawing contains. JwwHeader
 * is a bag of scalar settings and fixed-size tables: 16 layer groups of 16 layers, 10-entry pen
 * and text tables, and 257-entry and 33-entry Sxf tables. Its constructor sets only a few scalar
 * defaults, and CreateDefault fills the tables with starting values. Entities derive from
 * JwwEntity, which carries shared pen and layer attributes and makes each subclass supply an MFC
 * class name string. A dimension is built from child line, text and point objects, and a block
 * definition owns a list of further entities.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace RalveLin.Jww;

/// <summary>
/// Settings kept once per drawing. Table properties are get-only, so their sizes are fixed at
/// construction and callers change them element by element. A plain new instance leaves the name
/// tables full of nulls and most numbers at zero, so CreateDefault is the way to get a filled
/// header.
/// </summary>
[Serializable]
public sealed class JwwHeader
{
    /// <summary>
    /// Used as the default value of Version for every new header.
    /// </summary>
    public const uint CurrentVersion = 700;

    public uint Version { get; set; } = CurrentVersion;
    public string Memo { get; set; } = string.Empty;
    public uint PaperSize { get; set; } = 3;
    public uint CurrentLayerGroup { get; set; }
    /// <summary>
    /// Indexed by layer group 0 to 15; the two-dimensional layer tables below are indexed [group,
    /// layer], as CreateDefault fills them.
    /// </summary>
    public uint[] GroupStates { get; } = new uint[16];
    public uint[] CurrentLayers { get; } = new uint[16];
    public double[] GroupScales { get; } = new double[16];
    public uint[] GroupProtection { get; } = new uint[16];
    public uint[,] LayerStates { get; } = new uint[16, 16];
    public uint[,] LayerProtection { get; } = new uint[16, 16];
    public string[,] LayerNames { get; } = new string[16, 16];
    public string[] GroupNames { get; } = new string[16];
    public uint MaxLineWidth { get; set; }
    public double PrintOriginX { get; set; }
    public double PrintOriginY { get; set; }
    public double PrintScale { get; set; } = 1.0;
    public uint PrintSettings { get; set; }
    public uint GridMode { get; set; }
    public double GridX { get; set; } = 10.0;
    public double GridY { get; set; } = 10.0;
    public double GridDisplayMinimum { get; set; }
    public double GridBaseX { get; set; }
    public double GridBaseY { get; set; }
    public uint[] DimensionSettings { get; } = new uint[5];
    public double ShadowLevel { get; set; }
    public double ShadowMove { get; set; }
    public uint ShadowFlag { get; set; }
    public double WallShadowLevel { get; set; }
    public double SkyLevel { get; set; }
    public double SkyArcRadius { get; set; } = 50.0;
    public uint Unit3D { get; set; } = 1;
    public double ViewOriginX { get; set; }
    public double ViewOriginY { get; set; }
    public double ViewScale { get; set; } = 1.0;
    public double RangeOriginX { get; set; }
    public double RangeOriginY { get; set; }
    public double RangeScale { get; set; } = 1.0;
    public double[] MarkJumpScale { get; } = new double[8];
    public double[] MarkJumpOriginX { get; } = new double[8];
    public double[] MarkJumpOriginY { get; } = new double[8];
    public uint[] MarkJumpLayerGroup { get; } = new uint[8];
    public double TextBackgroundMargin { get; set; }
    public uint TextBackgroundFlags { get; set; }
    public double DoubleLineStopLength { get; set; }
    public double[] DoubleLineOffsets { get; } = new double[10];
    public uint DrawScreenPoints { get; set; }
    public uint DrawPrintPoints { get; set; }
    public uint[] ScreenColors { get; } = new uint[10];
    public uint[] ScreenWidths { get; } = new uint[10];
    public uint[] PrintColors { get; } = new uint[10];
    public uint[] PrintWidths { get; } = new uint[10];
    public double[] PrintPointRadii { get; } = new double[10];
    public uint[,] RegularLineTypes { get; } = new uint[8, 4];
    public uint[,] RandomLineTypes { get; } = new uint[5, 5];
    public uint[,] DoubleLineTypes { get; } = new uint[4, 4];
    public uint BitmapFirst { get; set; }
    public uint DrawTime { get; set; }
    public uint[] DrawingFlags { get; } = new uint[8];
    public uint[] EyeHorizontalRaw { get; } = new uint[3];
    public uint EyeInitialized { get; set; }
    public double[] EyeValues { get; } = new double[5];
    public double[] LastDimensions { get; } = new double[4];
    public uint SolidCustomColorFlag { get; set; }
    public uint SolidCustomColor { get; set; }
    public double CurrentTextSpacing { get; set; }
    public double TextArrangeLineGap { get; set; }
    public double TextArrangeCharacterCount { get; set; }
    /// <summary>
    /// The Sxf tables hold 257 entries each, against 10 for the regular pen tables. CreateDefault
    /// seeds only the print point radii, so Sxf colors and widths stay zero and color names stay
    /// null.
    /// </summary>
    public uint[] SxfScreenColors { get; } = new uint[257];
    public uint[] SxfScreenWidths { get; } = new uint[257];
    public string[] SxfColorNames { get; } = new string[257];
    public uint[] SxfPrintColors { get; } = new uint[257];
    public uint[] SxfPrintWidths { get; } = new uint[257];
    public double[] SxfPrintPointRadii { get; } = new double[257];
    /// <summary>
    /// Thirty-three rows of four values each; CreateDefault writes the same four values into every
    /// row.
    /// </summary>
    public uint[,] SxfLineTypes { get; } = new uint[33, 4];
    public string[] SxfLineTypeNames { get; } = new string[33];
    public uint[] SxfLineTypeSegmentCounts { get; } = new uint[33];
    public double[,] SxfLineTypePitches { get; } = new double[33, 10];
    public double[] TextWidths { get; } = new double[10];
    public double[] TextHeights { get; } = new double[10];
    public double[] TextSpacings { get; } = new double[10];
    public uint[] TextColors { get; } = new uint[10];
    public double CurrentTextWidth { get; set; } = 4.0;
    public double CurrentTextHeight { get; set; } = 4.0;
    public uint CurrentTextColor { get; set; } = 1;
    public uint CurrentTextType { get; set; } = 1;
    public uint TextBaseOffsetFlags { get; set; }
    public double[] TextBaseOffsetX { get; } = new double[3];
    public double[] TextBaseOffsetY { get; } = new double[3];

    /// <summary>
    /// Builds a header in which every group and layer has a name and the pen, text and Sxf tables
    /// are seeded. Unlike the constructor, it leaves no group or layer name null and no group scale
    /// at zero.
    /// </summary>
    public static JwwHeader CreateDefault()
    {
        var result = new JwwHeader();
        for (var group = 0; group < 16; group++)
        {
            // Group 0 gets state 3 and every other group gets 2; layer states follow the same
            // pattern, with only [0, 0] getting 3.
            result.GroupStates[group] = group == 0 ? 3u : 2u;
            result.CurrentLayers[group] = 0;
            result.GroupScales[group] = 1.0;
            // A single hexadecimal digit, so group 10 is named "A" and group 15 "F"; layer names
            // use the same format per layer index.
            result.GroupNames[group] = group.ToString("X1");
            // Only eight mark jump slots exist, so group % 8 sends groups 0 and 8 to slot 0,
            // groups 1 and 9 to slot 1, and so on. Each slot is written twice with 1.0, and other
            // mark jump tables stay zero.
            result.MarkJumpScale[group % 8] = 1.0;
            for (var layer = 0; layer < 16; layer++)
            {
                result.LayerStates[group, layer] = group == 0 && layer == 0 ? 3u : 2u;
                result.LayerNames[group, layer] = layer.ToString("X1");
            }
        }
        // Ten screen colors, taken in order for pen type indexes 0 to 9.
        Color[] palette = [Color.White, Color.FromArgb(0, 192, 192), Color.Black, Color.FromArgb(0, 192, 0), Color.FromArgb(192, 192, 0), Color.FromArgb(192, 0, 192), Color.Blue, Color.FromArgb(0, 128, 128), Color.FromArgb(255, 0, 128), Color.FromArgb(192, 192, 192)];
        // Print colors are white for index 0 and black for the rest, and they pass through
        // JwwColorEncoding just as the screen palette does. Every index also gets screen and print
        // width 1, point radius 1.0, and text width and height 4.0 with text color 1.
        for (var type = 0; type < 10; type++) { result.ScreenColors[type] = JwwColorEncoding.Encode(palette[type]); result.ScreenWidths[type] = 1; result.PrintColors[type] = JwwColorEncoding.Encode(type == 0 ? Color.White : Color.Black); result.PrintWidths[type] = 1; result.PrintPointRadii[type] = 1.0; if (type < result.TextWidths.Length) { result.TextWidths[type] = 4.0; result.TextHeights[type] = 4.0; result.TextColors[type] = 1; } }
        for (var index = 0; index < 257; index++) result.SxfPrintPointRadii[index] = 1.0;
        // Every Sxf line type row gets uint.MaxValue, 16, 1 and 10 in its four columns; the
        // segment counts, pitches and names stay zero or null.
        for (var index = 0; index < 33; index++) { result.SxfLineTypes[index, 0] = uint.MaxValue; result.SxfLineTypes[index, 1] = 16; result.SxfLineTypes[index, 2] = 1; result.SxfLineTypes[index, 3] = 10; }
        return result;
    }
}

/// <summary>
/// Shared attributes for every drawable element: pen style, color and width, plus the layer and
/// layer group it sits on. A new entity has pen style 1 and pen color 1 on layer 0 of group 0.
/// </summary>
[Serializable]
public abstract class JwwEntity
{
    public uint CurveGroup { get; set; }
    public byte PenStyle { get; set; } = 1;
    public ushort PenColor { get; set; } = 1;
    public ushort PenWidth { get; set; }
    public ushort Layer { get; set; }
    public ushort LayerGroup { get; set; }
    public ushort Flags { get; set; }

    /// <summary>
    /// このエンティティに対応する MFC CObject 派生クラス名を返します。
    /// </summary>
    internal abstract string MfcClassName { get; }
}

/// <summary>
/// A point entity at X, Y. Scale starts at 1.0, while Rotation, Temporary and Code start at zero.
/// </summary>
[Serializable]
public sealed class JwwPoint : JwwEntity
{
    internal override string MfcClassName => "CDataTen";
    public double X { get; set; }
    public double Y { get; set; }
    public double Scale { get; set; } = 1.0;
    public double Rotation { get; set; }
    public uint Temporary { get; set; }
    public uint Code { get; set; }
}

/// <summary>
/// 寸法要素。
/// 寸法線・寸法補助線・表示文字列・端点定義を1エンティティにまとめます。
/// </summary>
[Serializable]
public sealed class JwwDimension : JwwEntity
{
    /// <summary>
    /// Each part below starts as its own new instance, so a fresh dimension has no null parts and
    /// shares nothing with other dimensions. The setters still allow a part to be replaced, or set
    /// to null.
    /// </summary>
    internal override string MfcClassName => "CDataSunpou";
    /// <summary>SXFモード。</summary>
    public ushort SxfMode { get; set; }
    /// <summary>寸法線。</summary>
    public JwwLine DimensionLine { get; set; } = new();
    /// <summary>寸法値テキスト。</summary>
    public JwwText DimensionText { get; set; } = new();
    /// <summary>寸法補助線1（始点側）。</summary>
    public JwwLine ExtensionLine1 { get; set; } = new();
    /// <summary>寸法補助線2（終点側）。</summary>
    public JwwLine ExtensionLine2 { get; set; } = new();
    /// <summary>寸法線の描画点1。</summary>
    public JwwPoint DimensionPoint1 { get; set; } = new();
    /// <summary>寸法線の描画点2。</summary>
    public JwwPoint DimensionPoint2 { get; set; } = new();
    /// <summary>寸法補助線1の定義点。</summary>
    public JwwPoint ExtensionPoint1 { get; set; } = new();
    /// <summary>寸法補助線2の定義点。</summary>
    public JwwPoint ExtensionPoint2 { get; set; } = new();
}

/// <summary>
/// ブロック定義エンティティ。
/// ブロック名と所属エンティティのコレクションを保持します。
/// </summary>
[Serializable]
public sealed class JwwBlockDefinition : JwwEntity
{
    /// <summary>
    /// Entities is get-only and starts empty, so members are added to the existing list rather than
    /// by assigning a new one. Its element type is JwwEntity, so a definition may hold any entity
    /// subclass, including other block definitions.
    /// </summary>
    internal override string MfcClassName => "CDataList";
    /// <summary>ブロック名。</summary>
    public string Name { get; set; } = string.Empty;
    /// <summary>ブロック番号。</summary>
    public int Number { get; set; }
    /// <summary>参照されているかどうか。</summary>
    public bool Referenced { get; set; }
    /// <summary>
    /// Starts as true for each new definition; no code here ties it to CreatedTime.
    /// </summary>
    public bool UsesTime64Marker { get; set; } = true;
    /// <summary>ブロック生成時刻。</summary>
    public long CreatedTime { get; set; }
    /// <summary>このブロック定義に属するエンティティのコレクション。</summary>
    public List<JwwEntity> Entities { get; } = new();
}

using System.Text.Json.Serialization;

namespace CyneVia.Api;

/// <summary>simple_sheet_body 13-4。SheetBody に CreateSheetRules を付ける。</summary>
public sealed record SheetBodyParameters(string EntityId);

/// <summary>simple_sheet_rule 13-5 (モデル版)。SheetBody に SheetRules を設定する。</summary>
public sealed record SheetRulesParameters(string EntityId, SheetRules Rules);

/// <summary>simple_sheet_recognize 13-5.5。平板 Solid から Body + Rules を一括生成する。</summary>
public sealed record SheetRecognizeParameters(
    string EntityId,
    [property: JsonConverter(typeof(SubobjectRefJsonConverter))] SubobjectRef BaseFace,
    SheetRules Rules,
    bool DetectThickness = true);

/// <summary>simple_sheet_flange. SheetBody 13-8.1。</summary>
public sealed record SheetFlangeParameters(
    string EntityId,
    [property: JsonConverter(typeof(SubobjectRefsJsonConverter))] SubobjectRef[] Edges,
    SheetRules Rules,
    double Length,
    double AngleDegrees = 90.0,
    double Gap = 0.1,
    bool AutoCorner = true,
    int PositionReference = 0,
    int LengthReference = 0,
    double? StartDistance = null,
    double? EndDistance = null);

/// <summary>simple_sheet_line_bend. SheetBody 13-7.1 (mm)。
/// FixedFace = 固定面の Face Subobject、PositionReference: 0=Center。</summary>
public sealed record SheetBendParameters(
    string EntityId,
    string LineId,
    [property: JsonConverter(typeof(SubobjectRefJsonConverter))] SubobjectRef FixedFace,
    SheetRules Rules,
    double AngleDegrees = 90.0,
    int PositionReference = 0);

/// <summary>simple_sheet_bend_edit. SheetBody 13-8.2。
/// EntityId = LineBodySolidRef。LengthReference: 0=Center / 1=Outer / 2=Inner。</summary>
public sealed record SheetEditBendParameters(
    string EntityId,
    [property: JsonConverter(typeof(SubobjectRefJsonConverter))] SubobjectRef BendFace,
    double AngleDegrees,
    double Radius,
    double Length,
    int LengthReference = 0);

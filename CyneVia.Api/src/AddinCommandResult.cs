using System;

namespace CyneVia.Api;

/// <summary>
/// 調査、計測、レポート生成などの非破壊なアドオン処理結果を表します。
/// </summary>
/// <param name="Message">ユーザーまたはAI Agentへ返す結果メッセージです。</param>
public sealed record CommandResult(string Message);

/// <summary>
/// アドオンが追加するRibbonのタブとパネルの定義を表します。
/// </summary>
/// <param name="Id">タブ識別子です。</param>
/// <param name="Text">表示ラベルです。</param>
/// <param name="Panels">タブ内のパネル一覧です。</param>
public sealed record RibbonTab(string Id, string Text, RibbonPanel[] Panels);

/// <summary>
/// RibbonタブへAdd-inボタンを配置するパネル定義を表します。
/// </summary>
/// <param name="Id">パネル識別子です。</param>
/// <param name="Text">表示ラベルです。</param>
/// <param name="Buttons">パネルへ並ぶボタン一覧です。</param>
public sealed record RibbonPanel(string Id, string Text, RibbonButton[] Buttons);

/// <summary>
/// アドオンコマンドを呼び出すRibbonボタン定義です。
/// </summary>
public sealed record RibbonButton(
    string Id,
    string Text,
    string Description,
    IAddinCommand Command,
    bool RequiresDocument = true,
    string? SmallIconPath = null,
    string? LargeIconPath = null);

/// <summary>
/// 等高線計測の再計算に必要な入力値を表します。
/// </summary>
/// <param name="SeedId">等高線を構成する初期要素のオブジェクトIDです。</param>
/// <param name="CandidateIds">等高線を拡張する候補オブジェクトIDです。</param>
/// <param name="Origin">計測平面の原点です。</param>
/// <param name="Normal">計測平面の法線方向です。</param>
/// <param name="XDirection">計測結果の最初の座標軸方向です。</param>
public sealed record ContourMeasureParameters(
    string SeedId,
    string[] CandidateIds,
    Point3 Origin,
    Point3 Normal,
    Point3 XDirection);

/// <summary>
/// 等高線の描画対象の更新または削除を要求します。
/// </summary>
/// <param name="Contour">描く等高線です。</param>
/// <param name="Clear">trueの場合は描画ガイドを消去します。</param>
public sealed record ContourHighlightParameters(
    ContourMeasureParameters? Contour = null,
    bool Clear = false);

/// <summary>
/// レイアウト図面上のビュー操作要求を表します。
/// </summary>
/// <param name="Name">操作対象のビュー名です。</param>
/// <param name="Mode">作成、更新、削除のいずれかです。</param>
/// <param name="Index">指定されたビュー名の何番目を対象にするかです。1以上の場合のみ使用します。</param>
/// <param name="View">作成または更新時の視点です。</param>
public sealed record LayoutViewEditParameters(
    string Name,
    string Mode,
    int Index = -1,
    LayoutViewParameters? View = null);

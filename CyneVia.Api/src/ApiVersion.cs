/*
 * Holds shared constants: the major and minor version numbers of the automation contract, and
 * fixed drafting-guidance text in English and Japanese for model-specific skills.
 */
namespace CyneVia.Api;

/// <summary>Version of the local automation contract.</summary>
public static class ApiVersion
{
    /// <summary>
    /// Read together with Minor, so these values give contract version 1.8.
    /// </summary>
    public const int Major = 1;
    public const int Minor = 8;
}

/// <summary>Reusable geometry and drafting conventions for model-specific skills.</summary>
public static class DraftingGuidance
{
    /// <summary>
    /// One English block covering leader notes, centre-based dimensions, preserving user-specified
    /// dimensions, view scale and checking output with view.capture. It starts with a space.
    /// </summary>
    public const string Rules =
        " Drafting rules: prefer native text leaders for feature notes (R, hole counts, slots, chamfers) instead of separate Text and Line objects. Use layout.annotations with explicit text, anchor and landing points. Dimension circle/arc location or pitch from exact geometric centers when that is the intended dimension; do not substitute tangent endpoints merely because the resulting projected number is identical. Use center marks/centerlines where helpful. Overall, tangent and edge dimensions remain appropriate when specified. Respect the source drawing and explicit user instructions, including requests to preserve an existing dimension. Use measured native dimensions, preserve view scale, and inspect the rendered layout with view.capture.";
    /// <summary>
    /// Japanese counterpart of Rules. It leaves out the English text's references to
    /// layout.annotations, measured native dimensions, view scale and view.capture.
    /// </summary>
    public const string JapaneseRules =
        "製図ルール: R・穴数・長穴・面取り等の注記は、独立した文字と線ではなく、原則として文字付き引き出し線を使用します。円・円弧の位置やピッチを示す寸法は、意図に応じて正確な中心を基準とし、同じ数値になる接点で代用しません。必要に応じ中心マーク・中心線を付けます。全長・接線・端面基準の寸法は図面の指定に従い、ユーザーが現状維持を指定した寸法は変更しません。";
}

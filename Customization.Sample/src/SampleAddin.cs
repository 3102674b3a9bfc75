/*
 * Registers one ribbon tab with three panels of buttons at startup, each button bound to a
 * ToolCommand that shares this add-in's single UI object. That UI is either the default dialog
 * implementation or one passed to the constructor.
 */
using CyneVia.Api;

namespace Customization.Sample;

/// <summary>リボンへのタブ追加とサンプルコマンドの登録を示す。</summary>
public sealed class SampleAddin : ICadAddin
{
    /// <summary>
    /// Every command created in OnStartup holds this same instance.
    /// </summary>
    private readonly IToolUi ui;

    /// <summary>標準のダイアログUIを使う。</summary>
    public SampleAddin() : this(new ToolDialogs())
    {
    }

    /// <summary>設定・確認のUIを差し替える。</summary>
    public SampleAddin(IToolUi ui)
    {
        this.ui = ui;
    }

    public void OnStartup(IAddinContext context)
    {
        // The id serves as both button and command id and as the icon name prefix, so "number"
        // yields "number24.png" and "number48.png".
        RibbonButton Button(string id, string title, string description) =>
            new(id, title, description, new ToolCommand(id, ui), true, id + "24.png", id + "48.png");

        // Tab "sample" gets panels "text" (4 buttons), "edit" (4) and "report" (2), all built by
        // the local Button helper.
        context.RegisterTab(new RibbonTab("sample", "APIサンプル", new[]
        {
            new RibbonPanel("text", "文字", new[]
            {
                Button("number", "文字連番", "選択文字に連番を設定。位置・書式を保持します。"),
                Button("replace", "文字置換", "選択文字の一部を置換。大文字・小文字を区別します。"),
                Button("case", "大文字・小文字", "選択文字の英字を大文字または小文字へ変換します。"),
                Button("frame", "文字囲み", "WCS XY平面上の文字を矩形または円で囲みます。")
            }),
            new RibbonPanel("edit", "複写・整理", new[]
            {
                Button("array", "等間隔複写", "WCSのX・Y・Z間隔と複写数を指定。元の図形を残します。"),
                Button("similar", "同種・同層選択", "基準の1図形と同じ種類・レイヤーの図形を選択します。"),
                Button("duplicates", "重複線整理", "同じ属性で重なる線分・円を確認後に整理します。部分重複は対象外です。"),
                Button("bylayer", "色をByLayer", "選択図形の色だけをレイヤーに合わせます。")
            }),
            new RibbonPanel("report", "集計", new[]
            {
                Button("measure", "長さ・面積集計", "選択曲線の長さ・閉輪郭面積を別プロセスで計算します。"),
                Button("blocks", "ブロック集計", "モデル空間に直接挿入した名前付きブロックを集計します。")
            })
        }));
    }

    public void OnShutdown()
    {
        // 後始末するリソースを持たない
    }
}

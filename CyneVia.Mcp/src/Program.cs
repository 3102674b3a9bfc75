/*
 * Hosts a Model Context Protocol server over standard input and output. It registers the tool
 * classes found in this assembly and sends clients fixed guidance on CAD modeling and drafting.
 */
using System.Text.Json;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using ModelContextProtocol.Protocol;
using ModelContextProtocol.Server;
var builder = Host.CreateApplicationBuilder(args);
// The default providers are removed so that only the console logger added below writes log output.
builder.Logging.ClearProviders();
// A Trace threshold sends every log level to standard error, which keeps standard output free for
// the protocol messages the stdio transport reads and writes.
builder.Logging.AddConsole(options => options.LogToStandardErrorThreshold = LogLevel.Trace);
// ServerInstructions is returned to clients when they initialize. The text restates most of its
// English rules in Japanese, so an edit to one part may also belong in the other.
// WithToolsFromAssembly scans this assembly for attributed tool types.
builder.Services.AddMcpServer(options => options.ServerInstructions = "CyneVia modeling guidance: Modeling rule: when one physical part is built from multiple solids, you must unite its connected pieces with solid.boolean (kind=union) once that part's machining and any downstream use of the separate pieces are complete, during construction rather than only after the whole assembly. Verify a successful single-solid result and refresh entity IDs/revision after commit. Keep distinct physical parts separate, including separate instances of identical parts, nuts, washers and moving parts. Honor an explicit request to keep pieces separate. Do not add bridges or alter dimensions to join disconnected pieces without user authorization. If union fails, preserve the inputs and report the unresolved union; a block/group or overlapping solids is not a completed Boolean union. Drafting rules: prefer native text leaders for feature notes (R, hole counts, slots, chamfers) instead of separate Text and Line objects. Use layout.annotations with explicit text, anchor and landing points. Dimension circle/arc location or pitch from exact geometric centers when that is the intended dimension; do not substitute tangent endpoints merely because the resulting projected number is identical. Use center marks/centerlines where helpful. Overall, tangent and edge dimensions remain appropriate when specified. Respect the source drawing and explicit user instructions, including requests to preserve an existing dimension. Use measured native dimensions, preserve view scale, and inspect the rendered layout with view.capture.\n\n製図ルール: R・穴数・長穴・面取り等の注記は、独立した文字と線ではなく、原則として文字付き引き出し線を使用します。円・円弧の位置やピッチを示す寸法は、意図に応じて正確な中心を基準とし、同じ数値になる接点で代用しません。必要に応じ中心マーク・中心線を付けます。全長・接線・端面基準の寸法は図面の指定に従い、ユーザーが現状維持を指定した寸法は変更しません。\n\n同一の実物部品を複数のソリッドに分けて作成した場合は、その部品の加工と、分割形状を参照する後続工程が済んだ時点で、作成途中に solid.boolean（kind=union）で合体してください。成功して1ソリッドになったことを確認し、確定後の図形ID・revisionを取り直してください。同じ形状を複数配置した別の部品、ナット、ワッシャー、可動部品などは相互に合体しません。ユーザーが分離を指定した形状はそのまま残します。離れた形状をつなぐための補形状追加や寸法変更を勝手に行いません。合体に失敗した場合は元の形状を保持し、未完了であることと原因・エラーを報告してください。ブロック化・グループ化や単なる重ね合わせを、ブーリアン合体の完了として扱わないでください。").WithStdioServerTransport().WithToolsFromAssembly();
// RunAsync keeps the process alive until the host is stopped.
await builder.Build().RunAsync();

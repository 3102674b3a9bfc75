/*
 * Supplies part of the CAD automation service: a paged reader for stored job results, static
 * operation catalogs, a file-format table, and helpers that turn solids, curves, animation drives
 * and section planes into anonymous result objects. Each catalog entry pairs an operation id with
 * a description, a parameter type name, one of the mode strings "immediate", "worker" or
 * "worker-data", and a flag that is true in every entry shown. GetJobDataAsync slices one named
 * section of the JSON stored on a completed job. The static catalogs, StrictJson and WorkerSlot
 * are shared by every instance, while DescribeDrive reads the instance's own model.
 */
using CyneVia.Api;
using RalveLin;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using System.Text.Json;

namespace CyneVia.Automation;

public sealed partial class CadApiService
{
    /// <summary>
    /// Runs its body through Dispatch with the caller's token and returns one page of a finished
    /// job's stored JSON result. Array sections are sliced by offset and limit; any other section
    /// is returned whole and counts as one item.
    /// </summary>
    public Task<JobDataPage> GetJobDataAsync(JobDataRequest r, CancellationToken cancellationToken = default) => Dispatch(() =>
    {
        // The null check comes first so the request fields can be read. The job is then looked up
        // and permission is checked for the job's own operation, so a caller without that
        // permission fails before any page argument is examined.
        ArgumentNullException.ThrowIfNull(r); var j = Job(r.JobId); RequirePermission(j.Request.Operation);
        // Offset has no upper bound, but a page holds 1 to 256 items, so a limit of 0 or 300 is
        // rejected here.
        if (r.Offset < 0 || r.Limit is < 1 or > 256) throw Invalid("Offset >=0 and limit 1..256 required.");
        // The state must be exactly the string "completed" and the job must have stored data;
        // otherwise the error code is job_not_ready.
        if (j.Info.State != "completed" || !j.Data.HasValue) throw new CadApiException("job_not_ready","Choose a completed data job.");
        // The section must be a top-level property of the stored data. TryGetProperty matches
        // names case-sensitively, so a difference in case alone gives "Unknown result section."
        if (!j.Data.Value.TryGetProperty(r.Section, out JsonElement value)) throw Invalid("Unknown result section.");
        // A non-array section keeps this total of 1.
        int total = 1;
        if (value.ValueKind == JsonValueKind.Array)
        {
            // Total is the full array length, not the page size, so callers can work out how many
            // pages remain.
            total = value.GetArrayLength();
            // The slice is turned back into a JsonElement with the shared protocol options. For
            // example, 600 items with offset 512 and limit 256 give 88 items and a total of 600.
            // An offset of 700 gives an empty array, not an error.
            value = JsonSerializer.SerializeToElement(value.EnumerateArray().Skip(r.Offset).Take(r.Limit).ToArray(), LocalProtocol.Json);
        }
        else if (r.Offset != 0) throw Invalid("Summary offset must be zero.");
        // The requested offset is echoed back, so the caller can pair this page with its request.
        return new JobDataPage(j.Info, r.Section, value, total, r.Offset);
    }, cancellationToken);

 /// <summary>
 /// Covers contour measurement and highlighting, layout views, section planes, line styles and
 /// clothoids. Only the two data-producing entries use "worker-data"; section.generate uses
 /// "worker" and the rest run "immediate".
 /// </summary>
 private static readonly OperationInfo[] CoverageOperations=new[]{
  new OperationInfo("measure.contour","複数曲線から閉領域を認識して周長・面積・図心・断面二次モーメントを取得","ContourMeasureParameters","worker-data",true),
  new OperationInfo("measure.highlight","認識した閉輪郭を一時ハイライト／解除","ContourHighlightParameters","immediate",true),
  new OperationInfo("layout.view","既存レイアウトのビューを追加・更新・削除","LayoutViewEditParameters","immediate",true),
  new OperationInfo("section.plane","断面平面の作成・位置／方向／反転・ライブ断面設定","SectionPlaneParameters","immediate",true),
  new OperationInfo("section.generate","指定図形と断面平面からXY断面図を生成","SectionGenerateParameters","worker",true),
  new OperationInfo("styles.lineWidth","線幅定義を登録・更新","LineWidthParameters","immediate",true),
  new OperationInfo("styles.linePattern","線種定義を登録・更新","LinePatternParameters","immediate",true),
  new OperationInfo("geometry.clothoid","ネイティブのクロソイドを作成・更新","ClothoidParameters","immediate",true),
  new OperationInfo("geometry.clothoid.basic","対称クロソイド・円弧・クロソイドの基本型を作成","ClothoidBasicParameters","immediate",true),
  new OperationInfo("geometry.clothoid.stations","クロソイドの横断線／接線を作成","ClothoidStationParameters","immediate",true)};
 /// <summary>
 /// All three assembly analysis entries (contacts, mesh, solve) use the "worker-data" mode.
 /// </summary>
 private static readonly OperationInfo[] AssemblyOperations=new[]{
  new OperationInfo("analysis.assembly.contacts","複数ソリッド間の接合面を検出","AssemblyContactsParameters","worker-data",true),
  new OperationInfo("analysis.assembly.mesh","部品別領域・接合設定を保持した3Dメッシュを生成","AssemblyMeshParameters","worker-data",true),
  new OperationInfo("analysis.assembly.solve","部品ごとの材料でアセンブリの応力／熱解析","AssemblySolveParameters","worker-data",true)};
 /// <summary>
 /// All four animation entries (view, drive, schedule, control) run "immediate".
 /// </summary>
 private static readonly OperationInfo[] AnimationOperations=new[]{
  new OperationInfo("animation.view","アニメーションビューの作成・設定・削除","AnimationViewParameters","immediate",true),
  new OperationInfo("animation.drive","回転・曲線・2曲線ドライブの作成・更新・削除","AnimationDriveParameters","immediate",true),
  new OperationInfo("animation.schedule","アニメーションの動作時間・位置を設定／削除","AnimationScheduleParameters","immediate",true),
  new OperationInfo("animation.control","アニメーションの再生・一時停止・再開・停止","AnimationControlParameters","immediate",true)};
 /// <summary>
 /// Single-material mesh and solve; both use "worker-data", like the assembly versions.
 /// </summary>
 private static readonly OperationInfo[] AnalysisOperations=new[]{
  new OperationInfo("analysis.mesh","単一材料の2D／3Dメッシュを生成","AnalysisMeshParameters","worker-data",true),
  new OperationInfo("analysis.solve","メッシュ・材料・境界条件を指定し応力／定常・非定常熱解析","AnalysisSolveParameters","worker-data",true)};
 /// <summary>
 /// Everyday creation, editing, transform and layer operations, all "immediate". image.import is
 /// the only entry here with an English description.
 /// </summary>
 private static readonly OperationInfo[] BasicOperations=new[]{
  new OperationInfo("image.import","Embed a raster image on a WCS plane","ImportImageParameters","immediate",true),
  new OperationInfo("fill.create","閉輪郭の塗りつぶし・2色グラデーションを一括作成","CreateFillsParameters","immediate",true),
  new OperationInfo("fill.set","塗りつぶしの色・グラデーション・角度・透明度を変更","SetFillParameters","immediate",true),
  new OperationInfo("geometry.create","点・線・円・円弧・ポリライン・楕円・スプライン・文字の作成","CreateObjectsParameters","immediate",true),
  new OperationInfo("geometry.update","図形の定義を変更（IDと属性を維持）","UpdateGeometryParameters","immediate",true),
  new OperationInfo("text.update","文字内容だけを変更（書式・位置・IDを維持）","UpdateTextParameters","immediate",true),
  new OperationInfo("curve.trim","曲線の始点・終点パラメータでトリム","TrimCurveParameters","immediate",true),
  new OperationInfo("entities.rotate","任意軸で回転・回転複写","RotateParameters","immediate",true),
  new OperationInfo("entities.scale","基点を指定した等倍率の拡縮","ScaleParameters","immediate",true),
  new OperationInfo("entities.mirror","平面を指定した鏡像","MirrorParameters","immediate",true),
  new OperationInfo("entities.array.linear","等間隔の複写","LinearArrayParameters","immediate",true),
  new OperationInfo("entities.array.circular","軸まわりの等角度複写","CircularArrayParameters","immediate",true),
  new OperationInfo("attributes.set","図形のレイヤー・色・線種・線幅を変更","SetAttributesParameters","immediate",true),
  new OperationInfo("layers.set","レイヤー作成・属性変更・カレント設定","SetLayerParameters","immediate",true),
  new OperationInfo("layers.delete","未使用レイヤーを削除","DeleteLayerParameters","immediate",true)};


 /// <summary>
 /// Document, view, layout, block, curve, face and annotation operations, mixing all three modes.
 /// Some descriptions carry usage rules, such as querying cad_query kinds or leader-style drafting
 /// rules for layout.annotations.
 /// </summary>
 private static readonly OperationInfo[] WorkspaceOperations=[new OperationInfo("face.label","面に文字・画像ラベルを貼付け／置換／削除。平面・曲面対応、穴と境界でクリップ。JDCへ埋め込み。形状・体積不変。ラベル一覧はcad_query kind=surfaceLabels。","SurfaceLabelParameters","immediate",true),new OperationInfo("document.open","既存JDCをこのウィンドウで開く。未保存の変更があれば拒否。Undo対象外。図面未表示時はdocumentId空文字・expectedRevision=0。タイムアウト後は同じoperationIdで再照会。","OpenDocumentParameters","immediate",true),new OperationInfo("view.activate","モデル／レイアウトの表示を切り替え。倍率を維持（zoomToFit指定時だけフィット）。ビュー名はcad_query kind=viewsで取得。図形・Undoは変更しません。","ActivateViewParameters","immediate",true),new OperationInfo("view.capture","モデル／指定レイアウトをPNGへ描画して確認（図形変更なし）","DrawingCaptureParameters","immediate",true),new OperationInfo("layout.create","投影図・紙面図形・実寸表示の寸法を持つレイアウトを作成","LayoutCreateParameters","immediate",true),new OperationInfo("layout.activate","作成済みレイアウトを表示（以後のモデル操作にはモデル表示へ戻す）","LayoutActivateParameters","immediate",true),new OperationInfo("layout.annotations","既存紙面の注釈を文字付き引き出し線へ置換／追加。矢印先端と文字の棚位置を指定。製図ルール: R・穴数・長穴・面取り等の注記は、独立した文字と線ではなく、原則として文字付き引き出し線を使用します。円・円弧の位置やピッチを示す寸法は、意図に応じて正確な中心を基準とし、同じ数値になる接点で代用しません。必要に応じ中心マーク・中心線を付けます。全長・接線・端面基準の寸法は図面の指定に従い、ユーザーが現状維持を指定した寸法は変更しません。","LayoutAnnotationsParameters","immediate",true),new OperationInfo("block.create","選択図形から名前付きブロックを作成","BlockCreateParameters","immediate",true),new OperationInfo("block.insert","名前付きブロックを挿入","BlockInsertParameters","immediate",true),new OperationInfo("block.attributes","挿入ブロックの属性値を変更","BlockAttributesParameters","immediate",true),new OperationInfo("block.dynamic","既存ダイナミックブロックのパラメータを変更","BlockDynamicParameters","worker",true),new OperationInfo("entities.explode","パス・ブロック・シェル・ソリッドを1階層分解","ExplodeParameters","worker",true),new OperationInfo("curve.join","接続した曲線列を1本のパスへ結合","CurveJoinParameters","worker",true),new OperationInfo("curve.split","正規化パラメータで曲線を分割","CurveSplitParameters","worker",true),new OperationInfo("curve.offset","平面曲線の等距離線","CurveOffsetParameters","worker",true),new OperationInfo("solid.shell","開口面と厚さを指定してシェル化","ShellParameters","worker",true),new OperationInfo("face.move","指定面を移動","FaceMoveParameters","worker",true),new OperationInfo("face.rotate","指定面を回転","FaceRotateParameters","worker",true),new OperationInfo("face.radius","円柱等の半径を変更","FaceRadiusParameters","worker",true),new OperationInfo("measure.geometry","曲線長・閉鎖・平面性・断面積・体積・重心を計算", "MeasureParameters", "worker-data", true), new OperationInfo("solid.interference","ソリッド間の干渉・接触を形状を変更せずに検査", "InterferenceParameters", "worker-data", true), new OperationInfo("annotation.dimension","点列・角度・半径・直径・座標・引出し寸法を作成", "DimensionParameters","immediate",true),new OperationInfo("annotation.hatch","閉輪郭から現在／指定スタイルのハッチを作成","HatchParameters","worker",true)];

 /// <summary>
 /// A Solid is tested before ICurve. For a solid, the MassProperties array supplies the volume in
 /// index 0 and the centroid in 1 to 3. For a curve, section properties are computed only when it
 /// is closed and planar, on the curve's own plane: index 0 is the area, 1 to 3 the centroid, 4 and
 /// 5 Ixx and Iyy. Otherwise those fields stay null. Any other object reports Status "unsupported".
 /// The tolerance is used only for solids.
 /// </summary>
 static object Measure(string id,IGeoObject obj,double tolerance){if(obj is Solid s){var v=AutomationDirectEditing.MassProperties(s,tolerance);return new{Id=id,Status="available",Volume=v[0],Centroid=new Point3(v[1],v[2],v[3])};}if(obj is ICurve c){double[]?sp=null;if(c.IsClosed&&c.GetPlanarState()==PlanarState.Planar)sp=AutomationDirectEditing.SectionProperties(c,c.GetPlane());return new{Id=id,Status="available",Length=c.Length,Closed=c.IsClosed,Planar=c.GetPlanarState()==PlanarState.Planar,SectionArea=(double?)sp?[0],Centroid=sp==null?null:new Point3(sp[1],sp[2],sp[3]),Ixx=(double?)sp?[4],Iyy=(double?)sp?[5]};}return new{Id=id,Status="unsupported"};}
 /// <summary>
 /// A copy of the shared protocol options in which System.Text.Json rejects JSON properties that
 /// map to no member of the target type, throwing instead of ignoring them.
 /// </summary>
 static readonly JsonSerializerOptions StrictJson=new(LocalProtocol.Json){UnmappedMemberHandling=System.Text.Json.Serialization.JsonUnmappedMemberHandling.Disallow};

 /// <summary>
 /// Walks the DependsOn chain depth-first and, for a DualCurveDrive, both of its component drives,
 /// returning true once target is reached; a drive counts as depending on itself. The visited set
 /// ends recursion on cycles and shared branches, since a drive already seen returns false. Callers
 /// pass a fresh set for each query. Example: A depends on B, and B depends on target, so the
 /// result is true.
 /// </summary>
 internal static bool DriveDependsOn(IDrive? d,IDrive target,HashSet<IDrive> visited){if(d==null||!visited.Add(d))return false;if(d==target)return true;return DriveDependsOn(d.DependsOn,target,visited)||(d is DualCurveDrive du&&(DriveDependsOn(du.FirstDrive as IDrive,target,visited)||DriveDependsOn(du.SecondDrive as IDrive,target,visited)));}
/// <summary>
/// Type-specific fields are filled only for the matching drive class and are null otherwise. Any
/// drive that is neither AxisDrive nor CurveDrive is labelled "dualCurve". Index is the drive's
/// position in the model's drive list, and moved objects and the path curve are reported by the ids
/// that Describe assigns.
/// </summary>
private object DescribeDrive(IDrive d)=>new{Index=model.AllDrives.IndexOf(d),Name=d.Name,Type=d is AxisDrive?"axis":d is CurveDrive?"curve":"dualCurve",DependsOn=d.DependsOn?.Name,Position=d.Position,Moved=d.MovedObjects.Select(o=>Describe(o).Id).ToArray(),Location=(d as AxisDrive)is{}a?ToPoint(a.Location):null,Direction=(d as AxisDrive)is{}ad?ToPoint(ad.Direction):null,MoveAlong=(d as CurveDrive)?.MoveAlong is IGeoObject m?Describe(m).Id:null,NullPosition=(d as CurveDrive)?.NullPosition,Tangential=(d as CurveDrive)?.Tangential,FirstDrive=(d as DualCurveDrive)?.FirstDrive?.Name,SecondDrive=(d as DualCurveDrive)?.SecondDrive?.Name,Stretch=(d as DualCurveDrive)?.Stretch};
/// <summary>
/// Returns only the id part of Describe, for callers that need just the identifier.
/// </summary>
private string EntityId(IGeoObject o){var id=Describe(o).Id;return id;}
/// <summary>
/// Maps the out values from ReadSectionPlane to named fields in call order: a becomes Above, c
/// Below, l Live, fr Front and lu Lower, next to the plane's location, normal and x direction.
/// </summary>
private object DescribeSectionPlane(Block b){AutomationDirectEditing.ReadSectionPlane(b,out Plane p,out double a,out double c,out bool l,out bool fr,out bool lu);return new{Entity=Describe(b),Location=ToPoint(p.Location),Normal=ToPoint(p.Normal),DirectionX=ToPoint(p.DirectionX),Above=a,Below=c,Live=l,Front=fr,Lower=lu};}

 /// <summary>
 /// Initial and maximum count are both 1, so at most one holder at a time. Because the field is
 /// static, that limit is shared by every service instance.
 /// </summary>
 static readonly SemaphoreSlim WorkerSlot=new(1,1);
 /// <summary>
 /// Solid modelling, face, surface and sheet-metal operations, all in the "worker" mode.
 /// RemoveFacesParameters serves both solid.fillet.remove and face.remove, and SheetBodyParameters
 /// serves both sheet.unfold and sheet.refold.
 /// </summary>
 private static readonly OperationInfo[] HeavyOperations=[new OperationInfo("solid.primitive","箱・円柱・円すい・球・トーラス","PrimitiveParameters","worker",true),new OperationInfo("geometry.helix","軸・半径・高さ・巻数でらせんパスを作成","HelixParameters","worker",true),new OperationInfo("geometry.screw","閉断面をピッチ・巻数指定でらせん回転しソリッドを作成","ScrewParameters","worker",true),new OperationInfo("geometry.extrude","閉輪郭／面の押出し、曲線の押出し面","ExtrudeParameters","worker",true),new OperationInfo("geometry.revolve","断面を軸のまわりに回転","RevolveParameters","worker",true),new OperationInfo("geometry.sweep","断面とパスによるスイープ","SweepParameters","worker",true),new OperationInfo("geometry.loft","断面列と任意ガイドによるロフト","LoftParameters","worker",true),new OperationInfo("solid.boolean","ソリッドの和・差・積","BooleanParameters","worker",true),new OperationInfo("solid.fillet","指定エッジのフィレット","FilletParameters","worker",true),new OperationInfo("solid.fillet.resize","指定フィレット面と連続する丸みの半径を変更","ResizeFilletParameters","worker",true),new OperationInfo("solid.fillet.remove","指定フィレット面を除去して支持面を復元","RemoveFacesParameters","worker",true),new OperationInfo("solid.chamfer","基準面とエッジを指定した面取り","ChamferParameters","worker",true),new OperationInfo("face.offset","指定面のオフセット（通常コマンドと同じ経路）","FaceOffsetParameters","worker",true),new OperationInfo("face.remove","面削除・周辺面による修復","RemoveFacesParameters","worker",true),new OperationInfo("surface.trim","単独サーフェスを別面で分割","SurfaceTrimParameters","worker",true),new OperationInfo("surface.sew","面とシェルを縫合","SewParameters","worker",true),new OperationInfo("surface.create","閉じた平面輪郭から面を作成","CreateFaceParameters","worker",true),new OperationInfo("sheet.plate","板金基本板を作成","SheetPlateParameters","worker",true),new OperationInfo("sheet.recognize","既存ソリッドを板金認識","SheetRecognizeParameters","worker",true),new OperationInfo("sheet.rules","既存板金の板厚・曲げ設定を変更","SheetRulesParameters","worker",true),new OperationInfo("sheet.flange","エッジフランジを作成","SheetFlangeParameters","worker",true),new OperationInfo("sheet.bend","線を指定して曲げる","SheetBendParameters","worker",true),new OperationInfo("sheet.editBend","曲げ角・半径・長さを編集","SheetEditBendParameters","worker",true),new OperationInfo("sheet.hem","開きヘムを作成","SheetHemParameters","worker",true),new OperationInfo("sheet.jog","段曲げを作成","SheetJogParameters","worker",true),new OperationInfo("sheet.contour","連続フランジを作成","SheetContourParameters","worker",true),new OperationInfo("sheet.relief","曲げ逃げを作成／除去","SheetReliefParameters","worker",true),new OperationInfo("sheet.rip","指定エッジに切れ目を作成","SheetRipParameters","worker",true),new OperationInfo("sheet.corner","コーナーを処理","SheetCornerParameters","worker",true),new OperationInfo("sheet.unfold","板金を展開","SheetBodyParameters","worker",true),new OperationInfo("sheet.refold","加工を保持して再曲げ","SheetBodyParameters","worker",true),new OperationInfo("sheet.flatPattern","輪郭・曲げ線・注記から展開図を作成","SheetFlatPatternParameters","worker",true),new OperationInfo("sheet.loft","ロール・ロフト板金の作成／寸法・角R編集","SheetLoftParameters","worker",true),new OperationInfo("sheet.form","バーリング・ダボ・エンボス・ビード・ルーバー・絞り・ブリッジを作成","SheetFormParameters","worker",true),new OperationInfo("sheet.editForm","成形の編集・削除","SheetEditFormParameters","worker",true),new OperationInfo("sheet.manageBend","曲げの抑制・復元・削除・親変更","SheetManageBendParameters","worker",true)];

/// <summary>
/// Each entry gives a format id, its accepted extensions, whether it can be saved, and a summary.
/// Only jdc, jdc.json, dwg, dxf, jww, p21 and sfc are saveable; step, stl, obj, svg and ifc are
/// export-only. The jdc.json entry also accepts a bare .json extension.
/// </summary>
private static readonly(string Format,string[] Extensions,bool CanSave,string Summary)[] FileFormats=[("jdc",[".jdc"],true,"Native drawing; preserves editing information, models and layouts."),("jdc.json",[".jdc.json",".json"],true,"Native JSON drawing."),("dwg",[".dwg"],true,"DWG exchange. Some CAD-specific editing information may be lost; retain a JDC copy."),("dxf",[".dxf"],true,"DXF exchange. Some CAD-specific editing information may be lost; retain a JDC copy."),("jww",[".jww"],true,"Jw_cad 2D exchange; retain a JDC copy."),("p21",[".p21"],true,"SXF P21 2D exchange; requires the bundled native writer."),("sfc",[".sfc"],true,"SXF SFC 2D exchange; requires the bundled native writer."),("step",[".step",".stp"],false,"STEP active-model geometry."),("stl",[".stl",".stla",".stlb"],false,"Triangulated active-model surfaces; no lines, text or native editing data."),("obj",[".obj"],false,"Triangulated active-model surfaces; no lines, text or native editing data."),("svg",[".svg"],false,"Active-model 2D SVG, WCS XY plane. Select supported planar 2D objects."),("ifc",[".ifc"],false,"Active-model solids exported as ONE IFC component; use selection for one intended component.")];

/// <summary>
/// Filled once by ReadCommands when the type is first initialized. If that call throws, the type
/// fails to initialize.
/// </summary>
private static readonly(string Id,string Summary)[] InteractiveCommands=ReadCommands();

}

/*
 * Nested helper classes that hold the state of CadApiService operation jobs and edits.
 * JobCommit.Commit checks a request and its job, then swaps the job's consumed source objects for
 * its computed result objects inside service.Atomic, remembers the result and marks the job
 * committed. JobProgress, JobCompletion and JobFailure move a WorkJob through the state strings
 * that Commit later tests. OperationSources and OperationInputs turn ids and subobject references
 * into model objects, and the edit classes carry matching apply and revert steps for layouts,
 * surface labels, section planes, animation views and drives.
 */
using System; using System.Collections.Generic; using System.Globalization; using System.Linq; using System.Text; using System.Text.Json; using System.Threading; using IxviToApi=CyneVia.Api;
namespace CyneVia.Automation;
public sealed partial class CadApiService:IxviToApi.ICadAutomationApi,IxviToApi.ICadModelApi,IxviToApi.ICadApi,IDisposable,IxviToApi.ICadFileApi,IxviToApi.ICadInteractionApi,IxviToApi.ICadWorkspaceApi,IxviToApi.ICadJobApi,IxviToApi.ICadInputApi{
 sealed partial class JobCommit{
  internal IxviToApi.EditResult Commit(){
 // The fingerprint is "commit:" plus the JSON of the whole request, so a request that differs in
 // any serialized field gets another fingerprint. The previous state is captured before any change
 // and is handed to Present at the end. When Replay returns a result, it comes back before any
 // target, revision or job checks run.
 ArgumentNullException.ThrowIfNull(request,nameof(request));var previous=service.Current(true,false);var fingerprint="commit:"+JsonSerializer.Serialize(request,IxviToApi.LocalProtocol.Json);var replay=service.Replay(request.DocumentId,request.OperationId,fingerprint);if(replay!=null)return replay;
 // The job must belong to the current document and must have started from the current revision.
 // Its state must be "ready" and it must have a result, so a job that JobCompletion marked
 // "completed" (one with Data) is refused with job_not_ready.
 service.ValidateTarget(request.DocumentId,request.ExpectedRevision);var job=service.Job(request.JobId);service.RequirePermission(job.Request.Operation);if(job.Info.DocumentId!=service.documentId)throw new IxviToApi.CadApiException("document_changed","The result belongs to another document.");if(job.Info.SourceRevision!=service.revision)throw new IxviToApi.CadApiException("revision_conflict","Drawing changed while computing. Start the operation again from its new state.");if(job.Info.State!="ready"||job.Result==null)throw new IxviToApi.CadApiException("job_not_ready","Only a ready, uncommitted result can be committed.");
 // The consumed entities are resolved with a limit of 100 and must be editable. For
 // "block.dynamic" with exactly one BlockRef result and one BlockRef source, the copy is
 // reconnected to the block that the source references.
 var sources=service.ResolveEntities(job.Consumed,100,true);service.RequireEditable(sources);var objects=job.Result;if(job.Request.Operation=="block.dynamic"&&objects is{Length:1} dynamic_&&dynamic_[0] is RalveLin.GeoObject.BlockRef refCopy&&sources is{Length:1}&&sources[0] is RalveLin.GeoObject.BlockRef refSource)RalveLin.Actions.AutomationDirectEditing.ReconnectBlockDefinition(refCopy,refSource.ReferencedBlock);
 // With no sources, each result takes the current color, then the project defaults. Its hatch
 // style is read before SetDefaults and restored afterwards from the project's list by name, or
 // else the original style is kept. With sources, appearance comes from the first source only. The
 // locked-layer and geometry checks all run before the model is touched, so a throw here leaves
 // the drawing unchanged.
 foreach(var o in objects){if(sources.Length==0){var h=(o as RalveLin.GeoObject.Hatch)?.HatchStyle;if(o is RalveLin.Attribute.IColorDef c)c.ColorDef=service.project.ColorList.Current;service.project.SetDefaults(o);if(o is RalveLin.GeoObject.Hatch ch&&h!=null)ch.HatchStyle=service.project.HatchStyleList.Find(h.Name)??h;}else CadApiService.CopyAppearance(o,sources[0]);if(((RalveLin.Attribute.ILayer)o).Layer?.Locked??false)throw new IxviToApi.CadApiException("layer_locked","Result layer is locked.");CadApiService.ValidateGeometry(o);}
 // The results are described before they are added to the model.
 var infos=objects.Select(service.Describe).ToArray();
 // A source that is still owned by the model after Remove counts as a rejected removal and aborts
 // the atomic block. Results are added only after every source has been removed.
 service.Atomic(()=>{foreach(var s in sources){service.model.Remove(s);if(s.Owner==service.model)throw new IxviToApi.CadApiException("deletion_rejected","The model rejected replacement.");}service.AddObjects(objects);
 // the dimensions of the layouts' drawing views follow the model edges they are linked to (through the edges' drawing ids)
 foreach(var sheet in service.frameAccessor?.Invoke()?.AllViews.OfType<RalveLin.LayoutView>()??[])foreach(var patch in sheet.Layout.Patches)sheet.UpdateAssociativeDimensionsForPatch(patch,true);});
 // The changed flag is false only when there were no sources and no results; for example, 0
 // sources and 2 results gives true. Remember stores the result under the operation id and
 // fingerprint that Replay looks up.
 var result=new IxviToApi.EditResult(service.Snapshot(),infos,sources.Length!=0||objects.Length!=0);service.Remember(request.OperationId,fingerprint,result);
 // Clearing Result makes a second Commit of the same job fail the ready check. The results are
 // selected only when the request asks for it and there is at least one.
 job.Info=job.Info with{State="committed",Stage="committed"};job.Result=null;service.Present(previous,job.Request.SelectResult&&objects.Length!=0?objects:null);return result;
  }
 }
 /// <summary>
 /// Performs the same removal and addition as the atomic block in Commit, using the service reached
 /// through commit.
 /// </summary>
 sealed class ReplaceSources{
  public RalveLin.GeoObject.IGeoObject[] sources;
  public RalveLin.GeoObject.IGeoObject[] objects;
  public JobCommit commit;
  internal void Run(){
 // Each removal is checked through ownership before any result is added.
 foreach(var s in sources){commit.service.model.Remove(s);if(s.Owner==commit.service.model)throw new IxviToApi.CadApiException("deletion_rejected","The model rejected replacement.");}commit.service.AddObjects(objects);
  }
 }
 sealed class JobProgress{
  public CadApiService.WorkJob job;
  /// <summary>
  /// Only a running job has its stage changed, and the state itself is left alone. The method
  /// returns true in every case.
  /// </summary>
  internal bool MarkCalculating(){
 if(job.Info.State=="running")job.Info=job.Info with{Stage="calculating"};return true;
  }
 }
 sealed class JobCompletion{
  public RalveLin.GeoObject.IGeoObject[] objects;
  public CadApiService.WorkerOutput output;
  public JobProgress owner;
  /// <summary>
  /// A cancelled job keeps its state and gets no result; false reports that nothing was stored.
  /// </summary>
  internal bool Complete(){
 if(owner.job.Info.State=="cancelled")return false;
 owner.job.Result=objects;owner.job.Data=output.Data;owner.job.Consumed=output.Consumed;
 // Output with Data becomes "completed", and output without Data becomes "ready". Only a "ready"
 // job can be committed. ResultCount is the number of result objects.
 owner.job.Info=owner.job.Info with{State=output.Data!=null?"completed":"ready",Stage=output.Data!=null?"completed":"ready",ResultCount=objects.Length};
 return true;
  }
 }
 sealed class JobFailure{
  public Exception ex;
  public JobProgress owner;
  internal bool Fail(){
 // A requested cancellation wins over the exception: both the state and the error code become
 // "cancelled". Otherwise the state is "failed" and the code is the CadApiException code, or
 // "operation_failed" for other exceptions. In either case the result is dropped.
 owner.job.Result=null;owner.job.Info=owner.job.Info with{State=owner.job.Cancellation.IsCancellationRequested?"cancelled":"failed",Stage="finished",ErrorCode=owner.job.Cancellation.IsCancellationRequested?"cancelled":(ex as IxviToApi.CadApiException)?.Code??"operation_failed",Message=ex.Message};
 return true;
  }
 }
 sealed class LayoutAnnotationsEdit{
  public IxviToApi.LayoutAnnotationsParameters p;
  public RalveLin.Layout layout;
  public RalveLin.GeoObject.IGeoObject[] @remove;
  public RalveLin.GeoObject.Dimension[] @add;
  internal bool MatchesName(RalveLin.Layout l){
 return l.Name==p.Name;
 }
  internal bool IsOutOfRange(int i){
 // Valid indexes run from 0 to Count-1; with 3 paper objects, 3 and -1 are out of range.
 return i<0||i>=layout.PaperModel.Count;
 }
  internal RalveLin.GeoObject.IGeoObject ItemAt(int i){
 return layout.PaperModel[i];
 }
  internal void Apply(){
 // Each object is removed on its own, then all new dimensions are added together as one
 // GeoObjectList.
 foreach(var d in @remove)layout.PaperModel.Remove(d);layout.PaperModel.Add(new RalveLin.GeoObject.GeoObjectList(@add));
 }
 }
 sealed class SurfaceLabelEdit{
  public IxviToApi.SurfaceLabelParameters p;
  public RalveLin.GeoObject.Face face;
  public RalveLin.GeoObject.SurfaceLabel finalLabel;
  internal bool MatchesLabel(RalveLin.GeoObject.SurfaceLabel l){
 return l.Id==p.LabelId;
 }
  internal void Apply(){
 // Delegates to SurfaceLabel.Apply with the request's mode and label id.
 RalveLin.GeoObject.SurfaceLabel.Apply(face,finalLabel,p.Mode,p.LabelId);
 }
 }
 sealed class FaceLabelQuery{
  public RalveLin.GeoObject.IGeoObject owner;
  public CadApiService service;
  internal FaceLabels<IxviToApi.SubobjectRef,SurfaceLabelReport<string,string,string,string,int,double,double,double,IxviToApi.Point3,string>[]> DescribeFace(RalveLin.GeoObject.Face face,int index){
 // The reference carries the owner's id, the current revision, the kind "face" and the given
 // index. Labels is null when the face has no SurfaceLabels. Each label center is mapped through
 // the surface to a 3D point, and the surface's runtime type name is reported.
 var r=new IxviToApi.SubobjectRef(service.Describe(owner).Id,service.revision,"face",index);var labels=face.SurfaceLabels?.Items.Select(l=>new SurfaceLabelReport<string,string,string,string,int,double,double,double,IxviToApi.Point3,string>(l.Id,l.Text,l.ImageName,l.FontName,l.ColorArgb,l.Width,l.Height,l.RotationDegrees,CadApiService.ToPoint(face.Surface.PointAt(l.Center)),face.Surface.GetType().Name)).ToArray();return new FaceLabels<IxviToApi.SubobjectRef,SurfaceLabelReport<string,string,string,string,int,double,double,double,IxviToApi.Point3,string>[]>(r,labels);
 }
 }
 sealed class SurfaceLabelDescriber{
  public RalveLin.GeoObject.Face face;
  internal SurfaceLabelReport<string,string,string,string,int,double,double,double,IxviToApi.Point3,string> Describe(RalveLin.GeoObject.SurfaceLabel l){
 // Builds the same report as DescribeFace for one label, shaped to serve as a per-label callback.
 return new SurfaceLabelReport<string,string,string,string,int,double,double,double,IxviToApi.Point3,string>(l.Id,l.Text,l.ImageName,l.FontName,l.ColorArgb,l.Width,l.Height,l.RotationDegrees,CadApiService.ToPoint(face.Surface.PointAt(l.Center)),face.Surface.GetType().Name);
 }
 }
 sealed class OperationSources{
  public Dictionary<string,RalveLin.GeoObject.IGeoObject> objects;
  public IxviToApi.OperationRequest request;
  internal RalveLin.GeoObject.IGeoObject Source(string id){
 // Only objects in the source dictionary can be referenced; any other id is rejected as invalid
 // input.
 if(!objects.TryGetValue(id,out var obj))throw CadApiService.Invalid("Reference is not one of the source objects.");return obj;
 }
  internal RalveLin.GeoObject.Solid SolidOf(string id){
 return Source(id) is RalveLin.GeoObject.Solid s?s:throw CadApiService.Invalid("A solid is required.");
 }
  internal T Subobject<T>(IxviToApi.SubobjectRef reference,string parent=null)where T:class{
 // The reference must be non-null and made at the request's expected revision. When parent is
 // given, it must also name that entity.
 if(reference==null||reference.Revision!=request.ExpectedRevision||(parent!=null&&reference.EntityId!=parent))throw CadApiService.Invalid("Subobject reference is stale or belongs to a different body.");
 // The index is checked against the topology of the given kind and the item's type. For example,
 // index 5 among 5 edges, or a face found where an Edge is asked for, is rejected.
 var all=CadApiService.NativeTopology(Source(reference.EntityId),reference.Kind);if(reference.Index<0||reference.Index>=all.Length||all[reference.Index] is not T value)throw CadApiService.Invalid("Invalid subobject reference.");return value;
 }
  internal RalveLin.GeoObject.Edge[] Edges(string id,IxviToApi.SubobjectRef[] references){
 // Between 1 and 100 references, with no two equal under SubobjectRef's equality. Each is resolved
 // against entity id.
 if(references==null||references.Length<1||references.Length>100||references.Distinct().Count()!=references.Length)throw CadApiService.Invalid("Provide 1..100 distinct edges.");
 return references.Select(e=>Subobject<RalveLin.GeoObject.Edge>(e,id)).ToArray();
 }
  internal RalveLin.GeoObject.Face[] Faces(string id,IxviToApi.SubobjectRef[] references){
 if(references==null||references.Length<1||references.Length>100||references.Distinct().Count()!=references.Length)throw CadApiService.Invalid("Provide 1..100 distinct faces.");
 return references.Select(f=>Subobject<RalveLin.GeoObject.Face>(f,id)).ToArray();
 }
  internal RalveLin.GeoObject.Path PathOf(string id){
 // A Path is cloned, and a lone curve is cloned and wrapped in a new path, so the source object
 // itself is never returned.
 var obj=Source(id);if(obj is RalveLin.GeoObject.Path p)return(RalveLin.GeoObject.Path)((RalveLin.GeoObject.IGeoObjectImpl)p).Clone();if(obj is not RalveLin.GeoObject.ICurve c)throw CadApiService.Invalid("A curve or path is required.");var path=RalveLin.GeoObject.Path.Construct();path.Set(new[]{c.Clone()});return path;
 }
 }
 sealed class EdgeResolver{
  public string id;
  public OperationSources sources;
  internal RalveLin.GeoObject.Edge Resolve(IxviToApi.SubobjectRef e){
 return sources.Subobject<RalveLin.GeoObject.Edge>(e,id);
 }
 }
 sealed class FaceResolver{
  public string id;
  public OperationSources sources;
  internal RalveLin.GeoObject.Face Resolve(IxviToApi.SubobjectRef f){
 return sources.Subobject<RalveLin.GeoObject.Face>(f,id);
 }
 }
 sealed class ExtrudeStep{
  public RalveLin.GeoVector direction;
  public IxviToApi.ExtrudeParameters p;
  public OperationSources sources;
  internal RalveLin.GeoObject.IGeoObject Extrude(string id){
 // Curves are extruded as a cloned path through PathOf, and other objects are passed as they are.
 // The last argument is the negation of p.Solid. A null result becomes "Extrusion failed."
 return RalveLin.GeoObject.Make3D.MakePrism(sources.Source(id) is RalveLin.GeoObject.ICurve?sources.PathOf(id):sources.Source(id),direction,null,!p.Solid)??throw CadApiService.Invalid("Extrusion failed.");
 }
 }
 sealed class BooleanStep{
  public string id;
  public OperationSources sources;
  internal IEnumerable<RalveLin.GeoObject.Solid> Subtract(RalveLin.GeoObject.Solid s){
 // The solid named by id is subtracted from s.
 return RalveLin.GeoObject.Solid.SubtractChecked(s,sources.SolidOf(id))??throw CadApiService.Invalid("Subtraction failed.");
 }
  internal IEnumerable<RalveLin.GeoObject.Solid> Intersect(RalveLin.GeoObject.Solid s){
 // A failure message stops the step even if a result came back, and the message is included in the
 // error.
 string failure=null;var result=RalveLin.GeoObject.Solid.Intersect(s,sources.SolidOf(id),ref failure);if(failure!=null)throw CadApiService.Invalid("Intersection failed; original geometry is retained: "+failure);return result??throw CadApiService.Invalid("Intersection failed.");
 }
 }
 sealed class OperationInputs{
  public Dictionary<string,RalveLin.GeoObject.IGeoObject> objects;
  public IxviToApi.OperationRequest r;
  internal RalveLin.GeoObject.IGeoObject Source(string id){
 if(!objects.TryGetValue(id,out var o))throw CadApiService.Invalid("Unknown source.");return o;
 }
  internal RalveLin.GeoObject.ICurve CurveOf(string id){
 return Source(id) is RalveLin.GeoObject.ICurve c?c:throw CadApiService.Invalid("Choose a curve.");
 }
  internal(RalveLin.GeoObject.Solid,RalveLin.GeoObject.Face[]) FacesOf(string id,IxviToApi.SubobjectRef[] refs){
 // The faces come from the solid's single shell, checked inline. Each reference must name this id,
 // the expected revision and kind "face", with an index below the face count; for a 6-face shell,
 // index 6 fails. The count rule is 1..100, with no duplicates.
 var s=Source(id) is RalveLin.GeoObject.Solid v?v:throw CadApiService.Invalid("Choose a solid.");var shell=CadApiService.SingleShell(s);if(refs==null||refs.Length<1||refs.Length>100||refs.Distinct().Count()!=refs.Length||refs.Any(f=>f.EntityId!=id||f.Revision!=r.ExpectedRevision||f.Kind!="face"||f.Index<0||f.Index>=shell.Faces.Length))throw CadApiService.Invalid("Invalid face references.");return(s,refs.Select(f=>shell.Faces[f.Index]).ToArray());
 }
  internal RalveLin.GeoObject.IGeoObject CurveObject(string id){
 return (RalveLin.GeoObject.IGeoObject)CurveOf(id);
 }
  internal RalveLin.GeoObject.Solid InterferenceSolid(string id){
 return Source(id) as RalveLin.GeoObject.Solid??throw CadApiService.Invalid("Interference requires solids.");
 }
 }
 sealed class OperationSettings{
  public RalveLin.GeoVector displacement;
  public RalveLin.ModOp transform;
  public IxviToApi.BlockDynamicParameters @dynamic;
  public IxviToApi.MeasureParameters measure;
  public OperationInputs inputs;
  /// <summary>
  /// The face argument is ignored, and every face gets the same displacement; the same holds for
  /// Transform.
  /// </summary>
  internal RalveLin.GeoVector Displacement(RalveLin.GeoObject.Face f){
 return displacement;
 }
  internal RalveLin.ModOp Transform(RalveLin.GeoObject.Face f){
 return transform;
 }
  internal bool MatchesKey(RalveLin.DynamicBlockValue v){
 return v.Key==@dynamic.Key;
 }
  internal object MeasureSource(string id){
 // Measures the source with the tolerance from the measure parameters.
 return CadApiService.Measure(id,inputs.Source(id),measure.Tolerance);
 }
 }
 sealed class ToggleUndo{
  public RalveLin.Project owner;
  public bool applied;
  public System.Action apply;
  public System.Action restore;
  internal bool Toggle(){
 // Toggle registers itself as the undo step before it flips, so undoing calls Toggle again, which
 // flips back and registers the inverse. The first call on an unapplied state runs apply, and the
 // next runs restore. Each call marks the project modified.
 owner.Undo.AddUndoStep(new RalveLin.ReversibleChange(Toggle));var forward=!applied;applied=forward;RalveLin.Actions.AutomationDirectEditing.ApplyUndoState(owner,()=>{if(forward)apply();else restore();});owner.IsModified=true;return true;
 }
  internal void Run(){
 Toggle();
 }
 }
 sealed class LayerUndo{
  public CadApiService.LayerChange undo;
  public CadApiService.LayerState state;
  internal void Apply(){
 undo.Apply(state);
 }
 }
 sealed class SectionPlaneEdit{
  public bool adding;
  public CadApiService service;
  public RalveLin.GeoObject.Block block;
  public RalveLin.Plane plane;
  public IxviToApi.SectionPlaneParameters p;
  internal void Apply(){
 // A new section block is added to the model first. The plane, size and flags are then set on it
 // whether it was new or existing.
 if(adding)service.AddObjects(new RalveLin.GeoObject.IGeoObject[]{block});RalveLin.Actions.AutomationDirectEditing.UpdateSectionPlane(service.model,block,plane,p.Width,p.Height,p.Live,p.Flipped,p.Active);
 }
 }
 sealed class ContourCandidates{
  public Dictionary<string,RalveLin.GeoObject.IGeoObject> objects;
  public RalveLin.GeoObject.ICurve[] used;
  internal RalveLin.GeoObject.IGeoObject Source(string id){
 if(!objects.TryGetValue(id,out var o))throw CadApiService.Invalid("Unknown contour candidate.");return o;
 }
  internal bool IsUsed(string id){
 // Matches by reference identity against the object stored under id, which must be a key of
 // objects.
 return used.Any(c=>(object)c==objects[id]);
 }
 }
 sealed class UiWork<T>{
  public CancellationToken ct;
  public System.Threading.Tasks.TaskCompletionSource<T> result;
  public CadApiService service;
  public System.Func<T> work;
  internal void Run(){
 // A token cancelled before the start gives a cancelled task without running work. A closed
 // service or window gives cad_closed. Any exception from work, including these, lands on the task
 // instead of propagating.
 if(ct.IsCancellationRequested){result.TrySetCanceled(ct);return;}try{if(service.disposed||service.uiControl.IsDisposed)throw new IxviToApi.CadApiException("cad_closed","The CAD window is closed.");result.TrySetResult(work());}catch(Exception ex){result.TrySetException(ex);}
 }
 }
 sealed class AnimationViewEdit{
  public IxviToApi.AnimationViewParameters p;
  public RalveLin.FrameImpl frame;
  public CadApiService service;
  public RalveLin.AnimatedView existing;
  public RalveLin.AnimatedView view;
  public RalveLin.Projection projection;
  public RalveLin.GeoVector direction;
  public RalveLin.GeoVector up;
  public RalveLin.AnimationRepeatMode repeat;
  public RalveLin.Attribute.Layer[] layers;
  public RalveLin.GeoVector oldDirection;
  public RalveLin.GeoVector oldUp;
  public RalveLin.AnimationRepeatMode oldRepeat;
  public int oldCount;
  public double oldSpeed;
  public RalveLin.Attribute.Layer[] oldLayers;
  internal bool MatchesName(RalveLin.AnimatedView v){
 return v.Name==p.Name;
 }
  internal void Remove(RalveLin.AnimatedView v){
 // When the removed view is active, the first model view showing this service's model becomes
 // active before the view is removed.
 if(frame.ActiveView==v)frame.ActiveView=frame.AllViews.OfType<RalveLin.ModelView>().First(x=>x.Model==service.model);frame.RemoveView(v);
 }
  internal void RemoveExisting(){
 Remove(existing);
 }
  internal void RestoreExisting(){
 frame.AddView(existing);
 }
  internal bool MatchesViewName(RalveLin.IView v){
 return v.Name==p.Name;
 }
  internal RalveLin.Attribute.Layer LayerOf(string n){
 return service.project.LayerList.Find(n)??throw CadApiService.Invalid("Unknown layer: "+n);
 }
  internal bool IsVisible(RalveLin.Attribute.Layer l){
 return view.VisibleLayers.IsLayerChecked(l);
 }
  internal void Configure(RalveLin.GeoVector d,RalveLin.GeoVector u,RalveLin.AnimationRepeatMode mode,int count,double speed,RalveLin.Attribute.Layer[] visible){
 // Every project layer is set visible only if it appears in visible, so unlisted layers are
 // hidden. The view then refreshes and redraws.
 projection.SetDirection(d,u,service.model.Extent,true);view.RepeatMode=mode;view.RepeatCount=count;view.Speed=speed;foreach(var l in service.project.LayerList)view.VisibleLayers.Set(l,visible.Contains(l));view.RefreshConfiguration();((RalveLin.IView)view).InvalidateAll();
 }
  internal void Apply(){
 // A new view is added to the frame only after it has been configured, while an existing view is
 // reconfigured in place.
 Configure(direction,up,repeat,p.RepeatCount,p.Speed,layers);if(existing==null)frame.AddView(view);
 }
  internal void Revert(){
 // Mirrors Apply: a new view is removed again, and an existing one gets its saved direction, up,
 // repeat, count, speed and layers back.
 if(existing==null)Remove(view);else Configure(oldDirection,oldUp,oldRepeat,oldCount,oldSpeed,oldLayers);
 }
 }
 sealed partial class AnimationDriveEdit{
  public IxviToApi.AnimationDriveParameters p;
  public RalveLin.DriveList drives;
  public RalveLin.IDrive existing;
  public CadApiService service;
  public RalveLin.IDrive drive;
  public RalveLin.GeoPoint origin;
  public RalveLin.GeoPoint oldOrigin;
  public RalveLin.GeoVector axis;
  public RalveLin.GeoVector oldAxis;
  public double oldNull;
  public RalveLin.GeoObject.ICurve curve;
  public RalveLin.GeoObject.ICurve oldCurve;
  public bool oldTangent;
  public RalveLin.CurveDrive first;
  public RalveLin.CurveDrive oldFirst;
  public RalveLin.CurveDrive second;
  public RalveLin.CurveDrive oldSecond;
  public bool oldStretch;
  public RalveLin.IDrive parent;
  public RalveLin.IDrive oldParent;
  public double oldPosition;
  public RalveLin.GeoObject.IGeoObject[] objects;
  public RalveLin.GeoObject.IGeoObject[] oldObjects;
  public System.Func<(RalveLin.IDrive,double,double,bool),bool> update;
  internal bool MatchesName(RalveLin.IDrive d){
 return d.Name==p.Name;
 }
  internal RalveLin.IDrive DriveOf(string name){
 // A name shared by two drives makes SingleOrDefault throw, and a missing name gives the
 // invalid-input error.
 return drives.SingleOrDefault(d=>d.Name==name)??throw CadApiService.Invalid("Drive not found: "+name);
 }
  internal bool IsValidParent(RalveLin.IDrive d){
 // A drive cannot be its own parent. The rest of the check is left to IsValidParentOf with a fresh visited set.
 return d!=existing&&CadApiService.IsValidParentOf(d,existing,new HashSet<RalveLin.IDrive>());
 }
 }
}

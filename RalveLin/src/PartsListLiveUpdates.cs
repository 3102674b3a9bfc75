/*
 * Keeps parts-list tables in every model and layout paper model of a project up to date with the
 * solids, block references, blocks and balloon or marker location dimensions they count. Each
 * model gets a Space, which listens to object events, marks affected objects dirty and asks the
 * service to Queue. Queue hooks ApplicationIdle once. On idle, Flush runs every Space's Flush
 * inside Undo.UpdateDerivedData with updating set, so the tables' own edits are ignored by the
 * handlers. Each Space recounts only dirty objects, re-totals the touched item names and rewrites
 * a table only when its rows differ.
 */
using System.Linq;
namespace RalveLin {
internal sealed class PartsListLiveUpdates:System.IDisposable {
/// <summary>
/// Holds one service per project and is looked up by FlushProject; a weak table does not keep the
/// project alive.
/// </summary>
private static readonly System.Runtime.CompilerServices.ConditionalWeakTable
<Project,PartsListLiveUpdates>active=new System.Runtime.CompilerServices.ConditionalWeakTable
<Project,PartsListLiveUpdates>();
private readonly IFrame frame;
private readonly Project project;
private readonly System.Collections.Generic.Dictionary<Model,
Space>spaces=new System.Collections.Generic.Dictionary<Model,Space>();
/// <summary>
/// queued means OnIdle is subscribed; updating is true during Flush so the Space handlers skip the
/// service's own changes; disposed stops further queueing.
/// </summary>
private bool queued,updating,disposed;
internal PartsListLiveUpdates(IFrame frame) {
this.frame=frame;
project=frame.Project;
active.Remove(project);
active.Add(project,this);
project.ModelsChangedEvent+=ModelsChanged;
project.ViewChangedEvent+=ViewChanged;
AttachSpaces();
}
/// <summary>
/// Per-model counting state; all caches are rebuilt from scratch whenever initialize is set.
/// </summary>
private sealed class Space:System.IDisposable {
private readonly PartsListLiveUpdates service;
private readonly Model model;
private readonly System.Collections.Generic.HashSet<RalveLin.GeoObject.Block>tables=new System.Collections.Generic.HashSet<RalveLin.GeoObject.Block>();
private readonly System.Collections.Generic.HashSet<RalveLin.GeoObject.IGeoObject>dirty=new System.Collections.Generic.HashSet<RalveLin.GeoObject.IGeoObject>();
/// <summary>
/// Rows each object produced at its last count, kept so they can be subtracted from the totals when
/// the object changes or leaves.
/// </summary>
private readonly System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,System.Collections.Generic.List<PartsListRow>>contributions=new System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,System.Collections.Generic.List<PartsListRow>>();
/// <summary>
/// Component data instance seen at the last count; Changed compares it by reference.
/// </summary>
private readonly System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,PartsListComponentData>ownData=new System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,PartsListComponentData>();
/// <summary>
/// Item name to contributing object and its row, case-insensitive, so "Bolt" and "bolt" are
/// totalled together.
/// </summary>
private readonly System.Collections.Generic.Dictionary<string,System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,PartsListRow>>members=new System.Collections.Generic.Dictionary<string,System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,PartsListRow>>(System.StringComparer.OrdinalIgnoreCase);
private readonly System.Collections.Generic.Dictionary<string,PartsListRow>totals=new System.Collections.Generic.Dictionary<string,PartsListRow>(System.StringComparer.OrdinalIgnoreCase);
/// <summary>
/// Block definition to the references in this model that use it, so a change to the definition
/// re-marks them; referencedDefinitions is the reverse map.
/// </summary>
private readonly System.Collections.Generic.Dictionary<RalveLin.GeoObject.Block,System.Collections.Generic.HashSet<RalveLin.GeoObject.IGeoObject>>definitions=new System.Collections.Generic.Dictionary<RalveLin.GeoObject.Block,System.Collections.Generic.HashSet<RalveLin.GeoObject.IGeoObject>>();
private readonly System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,RalveLin.GeoObject.Block>referencedDefinitions=new System.Collections.Generic.Dictionary<RalveLin.GeoObject.IGeoObject,RalveLin.GeoObject.Block>();
/// <summary>
/// JSON of the project columns at the last full recount; a different value forces a full recount.
/// </summary>
private string columnSignature;
private bool initialize;
private long contributionUpdates;
internal Space(PartsListLiveUpdates service,Model model) {
this.service=service;
this.model=model;
model.GeoObjectAddedEvent+=Added;
model.GeoObjectsAddedEvent+=AddedMany;
model.GeoObjectRemovedEvent+=Removed;
model.GeoObjectsRemovedEvent+=RemovedMany;
model.GeoObjectDidChangeEvent+=Changed;
foreach(RalveLin.GeoObject.IGeoObject item in model) {
if(item is RalveLin.GeoObject.Block table&&PartsListOperations.IsPartsList(table))
tables.Add(table);
}
// Existing tables need a full count on the first flush.
if(tables.Count>0) {
initialize=true;
service.Queue();
}
}
private void AddedMany(RalveLin.GeoObject.IGeoObject[]items) {
foreach(var item in items)
Added(item);
}
private void RemovedMany(RalveLin.GeoObject.IGeoObject[]items) {
foreach(var item in items)
Removed(item);
}
private void Added(RalveLin.GeoObject.IGeoObject item) {
if(service.updating)
return;
if(item is RalveLin.GeoObject.Block table&&PartsListOperations.IsPartsList(table)) {
// The first table arriving needs a full recount, because nothing was tracked while no table
// existed.
if(tables.Count==0)
initialize=true;
tables.Add(table);
service.Queue();
}
else
Mark(item);
}
private void Removed(RalveLin.GeoObject.IGeoObject item) {
if(service.updating)
return;
if(item is RalveLin.GeoObject.Block table)
tables.Remove(table);
// With no tables left, all cached counts are dropped and initialize makes the next table start
// from a full recount.
if(tables.Count==0) {
dirty.Clear();
contributions.Clear();
ownData.Clear();
members.Clear();
totals.Clear();
ClearDefinitions();
initialize=true;
}
else
Mark(item);
}
private void Changed(RalveLin.GeoObject.IGeoObject item,RalveLin.GeoObject.GeoObjectChange change) {
if(service.updating||tables.Count==0)
return;
// A geometry-only change to a solid or reference whose own component data is still the same
// instance cannot change its rows, so it is not marked; attribute changes are always marked.
if((item is RalveLin.GeoObject.Solid||item is RalveLin.GeoObject.BlockRef)
&&!change.OnlyAttributeChanged
&&ownData.TryGetValue(item,out var oldOwnData)
&&ReferenceEquals(oldOwnData,PartsListComponentData.GetOwn(item))) {
return;
}
Mark(item);
}
private void Mark(RalveLin.GeoObject.IGeoObject item) {
if(tables.Count==0||!IsCandidate(item))
return;
dirty.Add(item);
service.Queue();
}
private static bool IsCandidate(RalveLin.GeoObject.IGeoObject item)
=>item is RalveLin.GeoObject.Solid
||item is RalveLin.GeoObject.BlockRef
||item is RalveLin.GeoObject.Block
||(item is RalveLin.GeoObject.Dimension dim&&dim.DimType==RalveLin.GeoObject.Dimension.EDimType.DimLocation
&&(dim.LocationSymbolType==RalveLin.GeoObject.Dimension.ELocationSymbolType.Balloon
||dim.LocationSymbolType==RalveLin.GeoObject.Dimension.ELocationSymbolType.Marker));
/// <summary>
/// A changed block definition re-marks every reference to it in this model.
/// </summary>
private void DefinitionChanged(RalveLin.GeoObject.IGeoObject definition,
RalveLin.GeoObject.GeoObjectChange change) {
if(service.updating)
return;
if(definitions.TryGetValue((RalveLin.GeoObject.Block)definition,out var references)) {
foreach(var item in references)
Mark(item);
}
}
private void TrackDefinition(RalveLin.GeoObject.IGeoObject item) {
// The item is first unlinked from its previous definition, and the event is dropped once no
// reference remains.
if(referencedDefinitions.Remove(item,out var oldDefinition)&&definitions.TryGetValue(oldDefinition,out var references)) {
references.Remove(item);
if(references.Count==0) {
definitions.Remove(oldDefinition);
oldDefinition.DidChangeEvent-=DefinitionChanged;
}
}
// Items that left this model stay untracked.
if(!ReferenceEquals(item.Owner,model))
return;
if(item is RalveLin.GeoObject.BlockRef reference
&&reference.ReferencedBlock is RalveLin.GeoObject.Block definition) {
if(!definitions.TryGetValue(definition,out var instances)) {
definitions[definition]=instances
=new System.Collections.Generic.HashSet<RalveLin.GeoObject.IGeoObject>();
definition.DidChangeEvent+=DefinitionChanged;
}
instances.Add(item);
referencedDefinitions[item]=definition;
}
}
private void ClearDefinitions() {
foreach(var definition in definitions.Keys)
definition.DidChangeEvent-=DefinitionChanged;
definitions.Clear();
referencedDefinitions.Clear();
}
/// <summary>
/// Compares in order: quantity, manual flag, every component variable and the custom values by key;
/// used to skip rewriting unchanged tables.
/// </summary>
private static bool SameRows(System.Collections.Generic.List<PartsListRow>first,
System.Collections.Generic.List<PartsListRow>second) {
if(first.Count!=second.Count)
return false;
for(int i=0;i<first.Count;i++) {
var a=first[i];var b=second[i];
if(a.Quantity!=b.Quantity||a.IsManual!=b.IsManual)
return false;
foreach(var key in PartsListComponentData.ComponentVariables) {
if(a.GetValue(key)!=b.GetValue(key))
return false;
}
if((a.CustomValues?.Count??0)!=(b.CustomValues?.Count??0))
return false;
if(a.CustomValues!=null) {
foreach(var value in a.CustomValues) {
if(b.CustomValues==null||!b.CustomValues.TryGetValue(value.Key,out var other)
||value.Value!=other) {
return false;
}
}
}
}
return true;
}
internal void Flush() {
// Only tables still in this model with SynchronizeWithCallouts set are rewritten.
var tables=this.tables.Where(t=>ReferenceEquals(t.Owner,model)
&&PartsListOperations.ReadData(t)?.SynchronizeWithCallouts==true).ToArray();
if(tables.Length==0) {
dirty.Clear();contributions.Clear();ownData.Clear();
members.Clear();totals.Clear();ClearDefinitions();initialize=true;return;
}
var columns=service.project.PartsListColumns;
string signature=System.Text.Json.JsonSerializer.Serialize(columns);
if(initialize||signature!=columnSignature) {
// A full recount marks every candidate dirty and discards all cached rows and totals.
dirty.UnionWith(model.Cast<RalveLin.GeoObject.IGeoObject>().Where(IsCandidate));
contributions.Clear();ownData.Clear();members.Clear();totals.Clear();ClearDefinitions();
columnSignature=signature;initialize=false;
}
var changedItems=new System.Collections.Generic.HashSet<string>(
System.StringComparer.OrdinalIgnoreCase);
// For each dirty object its old rows are subtracted and its item names recorded. If still in the
// model and not a table, it is counted alone. For example, a reference that gave row "A" and now
// gives "B" puts both A and B in changedItems.
foreach(var item in dirty) {
TrackDefinition(item);
if(contributions.Remove(item,out var oldRows)) {
foreach(var row in oldRows) {
if(members.TryGetValue(row.Item,out var map))
map.Remove(item);
changedItems.Add(row.Item);
}
}
ownData.Remove(item);
if(!ReferenceEquals(item.Owner,model))
continue;
if(item is RalveLin.GeoObject.Block table&&this.tables.Contains(table))
continue;
var rows=PartsListOperations.AggregateObjects(
new[]{item},columns);
// Counts the per-object aggregations done.
contributionUpdates++;
contributions[item]=rows;
ownData[item]=PartsListComponentData.GetOwn(item);
foreach(var row in rows) {
if(!members.TryGetValue(row.Item,out var map))
members[row.Item]=map=new System.Collections.Generic.Dictionary
<RalveLin.GeoObject.IGeoObject,PartsListRow>();
map[item]=row;
changedItems.Add(row.Item);
}
}
dirty.Clear();
var componentVariables=PartsListVariables.GetComponentVariables(columns);
// Each touched item is re-totalled from its members; quantities 2 and 3 give 5, and each blank
// variable takes the first non-blank member value in dictionary order.
foreach(var itemName in changedItems) {
if(!members.TryGetValue(itemName,out var map)||map.Count==0) {
// An item with no members left loses its total, so its row disappears from the tables.
members.Remove(itemName);totals.Remove(itemName);continue;
}
var total=new PartsListRow{Item=itemName,Quantity=0,IsManual=false};
foreach(var member in map.Values) {
total.Quantity+=member.Quantity;
foreach(var key in componentVariables) {
if(key!=nameof(PartsListRow.Item)&&string.IsNullOrWhiteSpace(total.GetValue(key)))
total.SetValue(key,member.GetValue(key));
}
}
totals[itemName]=total;
}
foreach(var table in tables) {
var data=PartsListOperations.ReadData(table);
// Counted rows come from the totals and manual rows from the table itself, all cloned so the table
// data and the caches share no row objects.
var rows=totals.Values.Select(row=>row.Clone()).Concat(
data.Rows.Where(row=>row.IsManual).Select(row=>row.Clone())).ToList();
// Values typed into a counted row are kept from the table's first row of that item where the totals
// leave them blank, so user edits survive as in a re-count.
foreach(var row in rows.Where(row=>!row.IsManual)) {
var saved=data.Rows.FirstOrDefault(old=>string.Equals(old.Item,row.Item,System.StringComparison.OrdinalIgnoreCase));
foreach(var key in componentVariables.Where(key=>saved!=null&&key!=nameof(PartsListRow.Item)&&string.IsNullOrWhiteSpace(row.GetValue(key))))
row.SetValue(key,saved.GetValue(key));
}
// Sorting before the comparison makes an unchanged table compare equal, and that table is left
// untouched.
rows.Sort(PartsListOperations.CompareRows);
if(SameRows(data.Rows,rows)) continue;
data.Rows=rows;
// Placement is taken from the header line and the first row line: the header gives origin and
// direction, and the offset between their start points gives the row step, negated for upward
// growth. It is set only when both lengths exceed Precision.eps.
if(table.Count>=2&&table.Item(0) is RalveLin.GeoObject.Line header
&&table.Item(1) is RalveLin.GeoObject.Line first) {
var vertical=first.StartPoint-header.StartPoint;
if(data.GrowthDirection==RalveLin.GeoObject.PartsListGrowthDirection.Up)
vertical=-vertical;
if((header.EndPoint-header.StartPoint).Length>Precision.eps
&&vertical.Length>Precision.eps) {
data.SetPlacement(header.StartPoint,
header.EndPoint-header.StartPoint,vertical);
}
}
PartsListOperations.ApplyToBlock(table,data,model);
}
}
/// <summary>
/// Unsubscribes from the model and from every tracked definition.
/// </summary>
public void Dispose() {
ClearDefinitions();
model.GeoObjectAddedEvent-=Added;
model.GeoObjectsAddedEvent-=AddedMany;
model.GeoObjectRemovedEvent-=Removed;
model.GeoObjectsRemovedEvent-=RemovedMany;
model.GeoObjectDidChangeEvent-=Changed;
}
}
/// <summary>
/// Attach skips null and known models, so ViewChanged can call this repeatedly and only new models
/// are added.
/// </summary>
private void AttachSpaces() {
for(int i=0;i<project.GetModelCount();i++)
Attach(project.GetModel(i));
for(int i=0;i<project.LayoutCount;i++)
Attach(project.GetLayout(i).PaperModel);
}
private void Attach(Model model) {
if(model!=null&&!spaces.ContainsKey(model))
spaces[model]=new Space(this,model);
}
private void ModelsChanged(Project sender,Model model,bool added) {
if(added)
Attach(model);
else if(spaces.Remove(model,out var space))
space.Dispose();
}
private void ViewChanged(Project sender,IView view) => AttachSpaces();
/// <summary>
/// Queueing during Flush is ignored, because updating is still set.
/// </summary>
private void Queue() {
if(queued||disposed||updating)
return;
queued=true;
frame.UIService.ApplicationIdle+=OnIdle;
}
private void OnIdle(object sender,System.EventArgs args) {
// Counting waits while another action runs, geometry is being edited or undo is applying; the
// handler stays subscribed and retries on the next idle.
if(!(frame.ActiveAction is RalveLin.Actions.SelectObjectsAction action)
||action.IsEditingGeometry||project.Undo.IsApplyingChange) {
return;
}
// The views paint only when asked, so the view shown is asked to show the rewritten tables.
try { Flush(); frame.ActiveView?.InvalidateAll(); }
catch(System.Exception ex) {
frame.UIService.ShowMessageBox("部品表を自動更新できませんでした。\n"+ex.Message,
"部品表",RalveLin.Substitutes.MessageBoxButtons.OK);
}
}
/// <summary>
/// Forces pending work, used before saving, even while undo is applying a change.
/// </summary>
internal static void FlushProject(Project project) {
if(project!=null&&active.TryGetValue(project,out var service))
service.Flush(true);
}
internal void Flush(bool beforeSave=false) {
// Nothing runs unless a change was queued.
if(!queued||updating||disposed||(!beforeSave&&project.Undo.IsApplyingChange))
return;
queued=false;
frame.UIService.ApplicationIdle-=OnIdle;
// Set before the edits and reset in finally, so a throwing flush does not leave the handlers
// muted.
updating=true;
try {
project.Undo.UpdateDerivedData(()=>{
foreach(var space in spaces.Values) space.Flush();
});
}
finally { updating=false;}
}
public void Dispose() {
disposed=true;
frame.UIService.ApplicationIdle-=OnIdle;
project.ModelsChangedEvent-=ModelsChanged;
project.ViewChangedEvent-=ViewChanged;
foreach(var space in spaces.Values) space.Dispose();
// The entry is removed only if it still points to this instance, so a newer service for the
// project is kept.
if(active.TryGetValue(project,out var current)&&ReferenceEquals(current,this))
active.Remove(project);
}
}
}

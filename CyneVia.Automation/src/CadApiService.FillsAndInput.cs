/*
 * Builds solid fills from closed planar boundaries, recolours existing solid hatches, imports
 * raster images as pictures, and runs interactive input sessions and region selection for the CAD
 * model. StartInputAsync validates a request, registers an InputSession keyed by operation ID in
 * inputSessions, marks it as activeInput and installs an ApiInputAction on the frame. The action's
 * callbacks update the cursor point, filter picks through InputOwner and AcceptInputEntity, gather
 * window results through RegionEntities, and finish through CompleteInput. GetInputAsync and
 * CancelInputAsync look sessions up again and run InspectInput, which cancels a waiting session
 * once its document, view or revision no longer matches.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Wintellect.PowerCollections;
using Attr = RalveLin.Attribute;
using Geo = RalveLin.GeoObject;

namespace CyneVia.Automation
{
    public sealed partial class CadApiService : CyneVia.Api.ICadAutomationApi, CyneVia.Api.ICadModelApi, CyneVia.Api.ICadApi, IDisposable, CyneVia.Api.ICadFileApi, CyneVia.Api.ICadInteractionApi, CyneVia.Api.ICadWorkspaceApi, CyneVia.Api.ICadJobApi, CyneVia.Api.ICadInputApi
    {
        private Geo.IGeoObject[] CreateFills(CyneVia.Api.CreateFillsParameters p)
        {
            // A null array, an empty array, more than 256 fills or any null entry is rejected
            // before any geometry is built.
            if (p.Fills is not {Length:>=1 and <=256} || p.Fills.Any(f => f==null)) throw Invalid("Provide 1..256 fills.");
            // The budget counts polyline vertices plus spline through-points across the whole
            // batch: 100 fills of 80 vertices (8000) pass, while 100 fills of 90 (9000) fail.
            if (p.Fills.Sum(f=>(f.Boundary?.Polyline?.Vertices?.Length??0)+(f.Boundary?.Spline?.ThroughPoints?.Length??0))>8192)
                throw Invalid("Fill batch vertex limit is 8192.");
            // ToArray forces every fill to be built and checked here, so one bad fill throws
            // before anything reaches the model.
            var objects=p.Fills.Select(f=>{
                // The return value is ignored, so the call acts here only through its own checks.
                FillPattern(f.Appearance);
                // A null layer name means the current layer, and an unknown name throws.
                var layer=f.Layer is null ? project!.LayerList.Current : project!.LayerList.Find(f.Layer)??throw Invalid("Unknown fill layer.");
                if(layer?.Locked==true)throw new CyneVia.Api.CadApiException("layer_locked","Fill layer is locked.");
                var curve=BuildGeometry(f.Boundary) as Geo.ICurve ?? throw Invalid("Fill boundary must be a curve.");
                if(!curve.IsClosed || curve.GetPlanarState()!=Geo.PlanarState.Planar)
                    throw Invalid("Fill boundary must be closed and planar.");
                var plane=curve.GetPlane();
                // The boundary is projected into its own plane to get a 2D border, so
                // self-cancelling or collapsed loops with area of 1e-12 or less are refused.
                if(new RalveLin.Shapes.Border(curve.GetProjectedCurve(plane)) is not RalveLin.Shapes.Border b || !b.IsClosed || b.Area<=1e-12)
                    throw Invalid("Fill boundary must enclose positive area.");
                var hatch=Geo.Hatch.Construct();
                // Defaults are applied first so the plane, shape, style and layer set below
                // override them.
                project!.SetDefaults(hatch);
                hatch.Plane=plane;
                hatch.CompoundShape=new RalveLin.Shapes.CompoundShape(new[]{new RalveLin.Shapes.SimpleShape(b)});
                hatch.HatchStyle=new Attr.HatchStyleSolid{Name="API Solid",Color=null};
                ((Geo.IGeoObjectImpl)hatch).Layer=layer;
                ApplyFill(hatch,f.Appearance);
                ValidateGeometry(hatch);
                return (Geo.IGeoObject)hatch;
            }).ToArray();
            // All hatches are added in a single Atomic call after the whole batch has been
            // validated.
            Atomic(()=> AddObjects(objects));
            return objects;
        }

        private Geo.IGeoObject[] SetFill(CyneVia.Api.SetFillParameters p)
        {
            FillPattern(p.Appearance);
            var objects=ResolveEntities(p.EntityIds,256,false);RequireEditable(objects);
            // Every resolved object must be a hatch with a solid style, so one wrong object
            // rejects the whole request.
            if(objects.Any(o=>o is not Geo.Hatch h || h.HatchStyle is not Attr.HatchStyleSolid))
                throw Invalid("Select native solid hatches.");
            Atomic(()=>{foreach(var o in objects)ApplyFill((Geo.Hatch)o,p.Appearance);});
            return objects;
        }

        private Geo.IGeoObject[] ImportImage(CyneVia.Api.ImportImageParameters p)
        {
            // Relative paths are refused, so the stored Picture.Path is always absolute.
            if(string.IsNullOrWhiteSpace(p.FilePath)||!Path.IsPathFullyQualified(p.FilePath))throw Invalid("An absolute image path is required.");
            var origin=Point(p.Location);var width=Vector(p.WidthAxis,true);var height=Vector(p.HeightAxis,true);Perpendicular(width!,height!);
            // The layer lock is checked before the file is opened, so a locked layer never costs
            // an image decode.
            if(project!.LayerList.Current?.Locked==true)throw new CyneVia.Api.CadApiException("layer_locked","Current layer is locked.");
            Bitmap bitmap;
            try
            {
                using var image=Image.FromFile(p.FilePath);
                // The product is computed in long to avoid int overflow; 8000×8000 is exactly
                // 64,000,000 and passes, while 10000×7000 fails.
                if((long)image.Width*image.Height>64_000_000)throw Invalid("Image exceeds 64 million pixels.");
                // The pixels are drawn into a new Bitmap so the source image can be disposed when
                // the using scope ends.
                bitmap=new Bitmap(image);
            }
            catch(Exception error)when(error is IOException or ArgumentException or OutOfMemoryException)
            {
                throw Invalid("Cannot decode image: "+error.Message);
            }
            // The picture is given its geometry and path before project defaults are applied.
            var picture=Geo.Picture.Construct();picture.Set(bitmap,origin,width,height);picture.Path=p.FilePath;project.SetDefaults(picture);
            Atomic(()=>AddObjects([picture]));return [picture];
        }

        public Task<CyneVia.Api.CadInputResult> StartInputAsync(CyneVia.Api.CadInputRequest request,CancellationToken cancellationToken=default)=>Dispatch(()=>
        {
            ArgumentNullException.ThrowIfNull(request);
            Current(false,false);
            // The serialized request acts as a signature, so resending the same operation ID is
            // idempotent only when every field is identical.
            var signature=JsonSerializer.Serialize(request,CyneVia.Api.LocalProtocol.Json);
            if(inputSessions.TryGetValue(request.OperationId,out var existing))
            {
                if(existing.Signature!=signature)throw new CyneVia.Api.CadApiException("operation_conflict","Input ID was reused with a different request.");
                // A repeated identical request returns the live session's state instead of
                // starting a second interaction.
                return InspectInput(existing);
            }
            // An ID that Replay already knows for this document is refused even though no input
            // session holds it.
            if(Replay(request.DocumentId,request.OperationId,"input:"+signature)!=null)throw new CyneVia.Api.CadApiException("operation_conflict","Operation ID was already used.");
            // All target, frame, animation and request checks run before anything is stored, so a
            // failed start leaves no session behind.
            ValidateTarget(request.DocumentId,request.ExpectedRevision);var frame=Current(true,false);RequireAnimationStopped();ValidateInput(request);
            // In this file sessions are removed only when starting fails, so the cap counts every
            // session begun in this drawing.
            if(inputSessions.Count>=1024)throw new CyneVia.Api.CadApiException("input_limit","Reopen the drawing before starting more input sessions.");
            var session=new InputSession(request,signature,Snapshot(),frame);
            // Cursor moves replace Result through a with-expression, keeping the rest of the
            // waiting result intact.
            var action=new ApiInputAction(request,p=>session.Result=session.Result with{CursorPoint=ToPoint(p)},item=>
            {
                var picked=InputOwner(item,request.SelectionOptions?.Target??"entity");
                return picked!=null&&AcceptInputEntity(picked,request.SelectionOptions?.Filter,frame.ActiveView);
            },(rectangle,inside)=>RegionEntities(frame.ActiveView,rectangle,inside,request.SelectionOptions?.Filter),result=>CompleteInput(session,result));
            // The session is registered before SetAction; if installing the action throws, it is
            // cancelled, the registration is undone and the exception propagates.
            session.Action=action;inputSessions.Add(request.OperationId,session);activeInput=session;
            try{frame.SetAction(action);}catch{action.Cancel("start_failed");activeInput=null;inputSessions.Remove(request.OperationId);throw;}
            return session.Result;
        },cancellationToken);

        public Task<CyneVia.Api.CadInputResult> GetInputAsync(string inputId,CancellationToken cancellationToken=default)=>Dispatch(()=>InspectInput(FindInput(inputId)),cancellationToken);
        public Task<CyneVia.Api.CadInputResult> CancelInputAsync(string inputId,CancellationToken cancellationToken=default)=>Dispatch(()=>
        {var session=FindInput(inputId);InspectInput(session);if(session.Result.State=="waiting")session.Action.Cancel("api_cancelled");return session.Result;},cancellationToken);
        /// <summary>
        /// A null or unknown ID throws input_not_found rather than returning null.
        /// </summary>
        private InputSession FindInput(string? id)=>id!=null&&inputSessions.TryGetValue(id,out var s)?s:throw new CyneVia.Api.CadApiException("input_not_found","Input ID is unknown in this drawing session.");
        private string? InputInvalidReason(InputSession s)
        {
            // The checks run in order, and the first mismatch decides the reason: document, then
            // view, then drawing revision.
            var frame=frameAccessor();if(!uiAvailable()||frame?.Project!=s.Project)return"document_changed";
            if(frame.ActiveView!=s.View||frame.ActiveView.Model!=model)return"view_changed";
            // History is synced before the comparison, and the revision is compared with the
            // request's ExpectedRevision, so any edit after the start invalidates the input.
            SyncHistory();if(revision!=s.Request.ExpectedRevision)return"drawing_changed";
            return null;
        }
        private CyneVia.Api.CadInputResult InspectInput(InputSession session)
        {
            if(session.Result.State=="waiting")
            {
                var reason=InputInvalidReason(session);
                if(reason!=null)session.Action.Cancel(reason);
            }
            return session.Result;
        }
        private void CompleteInput(InputSession session,ApiInputAction.Result value)
        {
            // A closed service reports cad_closed; any other mismatch turns the action's outcome
            // into cancelled and keeps the document captured at start.
            var changedReason=disposed?"cad_closed":InputInvalidReason(session);
            var state=changedReason!=null?"cancelled":value.State;
            var document=changedReason==null?Snapshot():session.Result.Document;
            var target=session.Request.SelectionOptions?.Target??"entity";
            // Picked items are mapped to their top-level owners and deduplicated, so two faces of
            // one solid yield a single entity.
            var entities=state=="accepted"&&value.Entities!=null
                ?value.Entities.Select(o=>InputOwner(o,target)!).Distinct().ToArray():null;
            // Point, number, text and pick point are filled in only when the state is accepted;
            // otherwise they stay null.
            session.Result=new CyneVia.Api.CadInputResult(session.Request.OperationId,session.Request.Kind,state,document,state=="accepted"?value.Point is {} point?ToPoint(point):null:null,state=="accepted"?value.Number:null,state=="accepted"?value.Text:null,entities?.Select(Describe).ToArray(),state=="accepted"?value.PickPoint is {} selectionPoint?ToPoint(selectionPoint):null:null,null,changedReason??value.Reason);
            // Subobjects are built from the raw picks without deduplication, each giving its
            // owner's ID and its index in that owner's topology.
            if(entities!=null&&target!="entity")
                session.Result=session.Result with{Subobjects=value.Entities!.Select(item=>
                {
                    var owner=InputOwner(item,target)!;
                    // For edges the pick is a curve owned by an Edge, so the Edge itself is what
                    // the topology array holds.
                    var selected=target=="edge"?item.Owner:(object)item;
                    var index=Array.IndexOf(Topology(owner,target),selected);
                    return new CyneVia.Api.SubobjectRef(Describe(owner).Id,document.Revision,target,index);
                }).ToArray()};
            // activeInput is cleared only if it still points at this session, so a newer session
            // stays active.
            if(activeInput==session)activeInput=null;
            if(state=="accepted"&&value.Entities!=null)
            {
                // Errors from updating the UI selection are logged, not thrown, so the completed
                // result still stands.
                try{frameAccessor()!.SelectedObjects=new Geo.GeoObjectList(entities!);}
                catch(Exception error){AddinCatalog.Log("Input selection: "+error.Message);}
            }
            // The action is released once complete; CancelInputAsync reaches Cancel only while the
            // state is still waiting.
            session.Action=null!;
        }
        private void CancelActiveInput(string reason)
        {
            activeInput?.Action?.Cancel(reason);
        }
        private static void ValidateInput(CyneVia.Api.CadInputRequest r)
        {
            if(r.Kind is not ("point" or "angle" or "corner" or "double" or "string" or "entity" or "distance" or "integer" or "keyword" or "selection"))throw Invalid("Unknown input kind.");
            if(string.IsNullOrWhiteSpace(r.Prompt)||r.Prompt.Length>256||r.Prompt.Any(char.IsControl))throw Invalid("Prompt must be 1..256 printable characters.");
            // The base point is converted only for its validation; the value is discarded.
            if(r.PointOptions?.BasePoint is {} basePoint)Point(basePoint);
            if(r.Kind is ("corner" or "distance" or "angle")&&r.PointOptions?.BasePoint==null)throw Invalid("This input requires a base point.");
            if(r.SelectionOptions is {} selection)
            {
                if(selection.Target is not ("entity"or"face"or"edge"))throw Invalid("Selection target must be entity, face or edge.");
                if(selection.Target!="entity"&&selection.UsePreselection)throw Invalid("Face/edge input does not reuse whole-object preselection.");
                // The minimum must be at least 0 and the maximum must lie in 1..1000 and be no
                // lower than the minimum.
                if(selection.MinimumCount<0||selection.MaximumCount<selection.MinimumCount||selection.MaximumCount is<1or>1000)
                    throw Invalid("Selection count bounds must be 0..1000.");
                // Entity input allows a minimum of 0 or 1 but a maximum of exactly 1.
                if(r.Kind=="entity"&&(selection.MinimumCount>1||selection.MaximumCount!=1))throw Invalid("Entity input accepts exactly one entity.");
			}
			ValidateInputFilter(r.SelectionOptions?.Filter);
			if(r.ValueOptions is {} value)
			{
                // Null options are skipped; NaN or infinity in any set option is refused.
                if(new[]{value.DefaultNumber,value.Minimum,value.Maximum}.Any(v=>v is not null&&!double.IsFinite(v.Value)))throw Invalid("Numeric options must be finite.");
                // Lifted comparisons with null are false, so this fires only when both bounds are
                // set.
                if(value.Minimum>value.Maximum)throw Invalid("Minimum exceeds maximum.");
                if(value.DefaultNumber is {} number&&!ApiInputAction.NumberAllowed(r,number))throw Invalid("Default number is outside allowed range.");
                if(value.DefaultText?.Length>4096)throw Invalid("Default text is too long.");
            }
            if(r.Kind=="keyword")
            {
                var keywords=r.ValueOptions?.Keywords;
                // Duplicates are matched case-insensitively, so "Yes" and "yes" together are
                // refused.
                if(keywords==null||keywords.Length is<1or>64||keywords.Any(k=>string.IsNullOrWhiteSpace(k)||k.Length>128||k.Any(char.IsControl))||keywords.Distinct(StringComparer.OrdinalIgnoreCase).Count()!=keywords.Length)
                    throw Invalid("Supply 1..64 distinct printable keywords.");
                if(r.ValueOptions!.DefaultText!=null&&!keywords.Contains(r.ValueOptions.DefaultText,StringComparer.OrdinalIgnoreCase))throw Invalid("Default keyword must be one of the choices.");
            }
        }
		private static void ValidateInputFilter(CyneVia.Api.SelectionFilter? filter)
		{
			if (filter == null) return;
			// Both lists get the same limits, and a null list is skipped.
			foreach (var values in new[] { filter.Kinds, filter.Layers })
				if (values is { Length: > 128 } || values?.Any(value => string.IsNullOrWhiteSpace(value) || value.Length > 256) == true)
					throw Invalid("Filter lists accept at most 128 nonempty names.");
		}
		private bool AcceptInputEntity(Geo.IGeoObject item,CyneVia.Api.SelectionFilter? filter,RalveLin.IView view)
        {
            // Only top-level model objects that are visible and lie on a layer visible in a
            // ModelView qualify; any other view type rejects everything.
            if(item.Owner!=model||!item.IsVisible||view is not RalveLin.ModelView visible||!visible.IsLayerVisible(item.Layer))return false;
            if(item.Layer?.Locked==true&&filter?.IncludeLocked!=true)return false;
            // Kinds match the runtime type name and Layers the layer name, both ignoring case; an
            // object without a layer is matched as an empty name.
            return filter?.Kinds==null||filter.Kinds.Contains(item.GetType().Name,StringComparer.OrdinalIgnoreCase)
                ?filter?.Layers==null||filter.Layers.Contains(item.Layer?.Name??"",StringComparer.OrdinalIgnoreCase):false;
        }
        private Geo.IGeoObject? InputOwner(Geo.IGeoObject item,string target)
        {
            // In entity mode nested objects yield null; only direct children of the model count.
            if(target=="entity")return item.Owner==model?item:null;
            if(target=="face"&&item is not Geo.Face||target=="edge"&&item.Owner is not RalveLin.GeoObject.Edge)return null;
            // For edges the search starts at the object owning the Edge and then climbs owners to
            // the topmost geometry object.
            var current=target=="edge"?((RalveLin.GeoObject.Edge)item.Owner).Owner:item;
            while(current?.Owner is Geo.IGeoObject parent)current=parent;
            // The root must belong to the model and be a Solid, Shell or Face.
            if(current?.Owner!=model||current is not(Geo.Solid or Geo.Shell or Geo.Face))return null;
            object selected=target=="edge"?item.Owner:item;
            // A pick not found in the root's topology for this target is rejected.
            var index=Array.IndexOf(Topology(current,target),selected);
            return index<0?null:current;
        }
        private Geo.IGeoObject[] RegionEntities(RalveLin.IView view,RalveLin.BoundingRect rectangle,bool inside,CyneVia.Api.SelectionFilter? filter)
        {
            var visible=new Set<Attr.Layer>(((RalveLin.ModelView)view).GetVisibleLayers());
            // Taking 1001 lets callers detect more than 1000 hits without collecting the whole
            // region.
            return[.. model!.GetObjectsFromRect(rectangle,view.Projection,visible,RalveLin.PickMode.Standard,null).Cast<Geo.IGeoObject>()
                .Where(o=>AcceptInputEntity(o,filter,view)&&o.HitTest(view.Projection,rectangle,inside)).Distinct().Take(1001)];
        }

        public Task<CyneVia.Api.SelectionInfo> SelectRegionAsync(CyneVia.Api.SelectionRegionRequest r,CancellationToken cancellationToken=default)=>Dispatch(()=>
        {
            ArgumentNullException.ThrowIfNull(r);
            var frame=Current(true,false);ValidateTarget(r.DocumentId,r.ExpectedRevision);ValidateInputFilter(r.Filter);
            Geo.IGeoObject[] picked;
            // All mode applies the same visibility, lock and filter checks as picking, stopping at
            // 1001 objects.
            if(r.Mode=="all")picked=[.. ((RalveLin.Model)model!).Cast<Geo.IGeoObject>().Where(o=>AcceptInputEntity(o,r.Filter,frame.ActiveView)).Take(1001)];
            else if(r.Mode is "window" or "crossing")
            {
                // Both corners are projected into the active view, so the rectangle follows the
                // current viewing direction.
                var p1=frame.ActiveView.Projection.ProjectUnscaled(Point(r.First));var p2=frame.ActiveView.Projection.ProjectUnscaled(Point(r.Second));
                var rectangle=new RalveLin.BoundingRect(p1,p2);
                // Two corners sharing a screen x or y would form a line, which is refused.
                if(rectangle.Width<=1e-9||rectangle.Height<=1e-9)throw Invalid("Selection rectangle needs nonzero width and height.");
                // Window mode keeps only objects wholly inside the rectangle; crossing mode also
                // keeps objects it touches.
                picked=RegionEntities(frame.ActiveView,rectangle,r.Mode=="window",r.Filter);
            }
            else throw Invalid("Selection mode must be all, window or crossing.");
            // The 1001st object signals overflow, so the whole request fails instead of returning
            // a truncated set.
            if(picked.Length>1000)throw Invalid("Selection exceeds 1000 objects; use a filter or smaller region.");
            // The frame selection is replaced only on request; otherwise it is left untouched.
            if(r.SetSelection)frame.SelectedObjects=new Geo.GeoObjectList(picked);
            return new CyneVia.Api.SelectionInfo(Snapshot(),picked.Select(Describe).ToArray(),picked.Length,0);
        },cancellationToken);
    }
}

/*
 * Runs a two-step mouse interaction in a single model. The first click picks a face of the
 * selected export objects; the second gets a port position from PickPosition, either as a free
 * point or as a circle or rectangle outline, depending on PointMode. The finished value is stored
 * in Result and the action removes itself. Changed is raised whenever Message changes, and Closed
 * is raised once on removal. OnSetAction must run before Cancel or ResetFace will clear anything.
 * Any change to a selected object, or its removal from the model, cancels the pick.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;

namespace CyneVia.Ifc;

public sealed partial class PortPickAction : RalveLin.Actions.Action
{
    /// <summary>
    /// The objects chosen for export; CanUse accepts only faces owned by one of them or found in
    /// blockFaces.
    /// </summary>
    private readonly HashSet<IGeoObject> roots;
    private readonly Model model;
    /// <summary>
    /// Null during the first step; once set, clicks are read as positions on this face.
    /// </summary>
    private Face? face;
    public bool PointMode{get;private set;}
    public string Message{get;private set;}=DialogText.Get("① 接続口の向きの基準となる面をクリックしてください。");
    public PortGeometryResult? Result{get;private set;}
    public event System.Action? Changed,Closed;
    public PortPickAction(IEnumerable<IGeoObject> selection,Model model){roots=new(selection);this.model=model;Source?.Follow(this);}
    public override string GetID()=>"IFC.Port.Pick";
    /// <summary>
    /// True only between OnSetAction and OnRemoveAction. This stops Cancel from removing the action
    /// twice or before it is set.
    /// </summary>
    private bool attached;
    /// <summary>
    /// Faces of blocks and block references are gathered once here so picking can match them by
    /// reference. Any later change to a root cancels the action, so this cache is not reused after
    /// a change.
    /// </summary>
    public override void OnSetAction(){base.OnSetAction();OnlyThisModel=model;attached=true;foreach(var root in roots)root.DidChangeEvent+=SourceChanged;foreach(var block in roots.Where(o=>o is Block or BlockRef))blockFaces[block]=Faces(block).ToArray();model.GeoObjectRemovedEvent+=ModelRemoved;}
    private readonly Dictionary<IGeoObject,Face[]> blockFaces=new();
    /// <summary>
    /// Walks solids through their shells, block references through their flattened copy, and blocks
    /// through their children. Other objects yield no faces.
    /// </summary>
    private static IEnumerable<Face> Faces(IGeoObject obj)
    {
        if(obj is Solid solid)foreach(var shell in solid.Shells)foreach(var faceItem in shell.Faces)yield return faceItem;
        else if(obj is BlockRef reference)foreach(var faceItem in Faces(reference.Flattened))yield return faceItem;
        else if(obj is Block block)foreach(var child in block.Children)foreach(var faceItem in Faces(child))yield return faceItem;
    }
    private void SourceChanged(IGeoObject sender,GeoObjectChange change)=>Cancel();
    private void ModelRemoved(IGeoObject obj){if(roots.Contains(obj))Cancel();}
    public void SetPointMode(bool enabled){PointMode=enabled;Prompt();}
    public void ResetFace(){face=null; if(attached)FeedBack.ClearAll(); Prompt();}
    private void Prompt()
    {
        // Selects the first-step prompt while no face is chosen, otherwise the point or outline
        // prompt.
        Message=face==null?DialogText.Get("① 接続口の向きの基準となる面をクリックしてください。"):PointMode?DialogText.Get("② 面上の接続位置をクリックしてください。端点・中心などのスナップも使えます。"):DialogText.Get("② 選択面にある円形開口の縁、または矩形の辺をクリックしてください。");
        Changed?.Invoke();
    }
    private bool CanUse(Face candidate,IView view)
    {
        var pickedRoot=blockFaces.Values.Any(cached=>cached.Contains(candidate));
        // Walks up the owner chain and rejects the face if any owner is hidden, sits on a locked
        // layer, or sits on a layer hidden in this view.
        for(IGeoObject? object3d=candidate;object3d!=null;object3d=object3d.Owner as IGeoObject)
        {
            if(!object3d.IsVisible||object3d.Layer?.Locked==true||(object3d.Layer!=null&&view.ProjectedModel!=null&&!view.ProjectedModel.IsLayerVisible(object3d.Layer)))return false;
            if(roots.Contains(object3d))pickedRoot=true;
        }
        // The face counts only if it is a cached block face or some owner in its chain is one of
        // the objects chosen for export.
        return pickedRoot;
    }
    private (Face? Face,GeoPoint Point) PickFace(MouseEventArgs e,IView view)
    {
        var ray=view.Projection.PointBeam(new System.Drawing.Point(e.X,e.Y));
        var best=double.MaxValue;Face?result=null;var bestPoint=GeoPoint.Origin;
        var screen=new System.Drawing.Point(e.X,e.Y);
        // Ordinary face picks are joined by the cached faces of any block root under the cursor.
        IEnumerable<Face> candidates=view.PickObjects(screen,PickMode.Face).OfType<Face>();
        if(blockFaces.Count>0)
        {
            var pickedRoots=view.PickObjects(screen);
            foreach(var root in blockFaces.Keys.Where(r=>pickedRoots.Contains(r)))candidates=candidates.Concat(blockFaces[root]);
        }
        foreach(var candidate in candidates.Distinct())
        {
            if(!CanUse(candidate,view))continue;
            foreach(var uv in candidate.Surface.GetLineIntersection(ray.Location,ray.Direction))
            {
                // Skips ray hits that fall on the surface but outside the face's bounds.
                var parameter=uv;if(!candidate.Contains(ref parameter,true))continue;
                var point=candidate.Surface.PointAt(parameter);var depth=(point-ray.Location)*ray.Direction.Normalized;
                // Ignores hits behind the eye and keeps the nearest hit along the ray. With no
                // hit, the face is null and the point stays at the origin.
                if(depth<0||depth>=best)continue;
                best=depth;result=candidate;bestPoint=point;
            }
        }
        return(result,bestPoint);
    }
    public override void OnMouseMove(MouseEventArgs e,IView view)
    {
        if(view.Model!=model)return;
        try
        {
            // Preview is redrawn from scratch on each move, and errors raised while previewing are
            // discarded.
            FeedBack.ClearAll();
            if(face==null){var picked=PickFace(e,view);if(picked.Face!=null)FeedBack.AddSelected(picked.Face);}
            else
            {
                FeedBack.AddSelected(face);
                var value=PickPosition(e,view);
                if(value!=null)DrawMarker(value);
            }
        }
        catch{}
    }
    private void DrawMarker(PortGeometryResult value)
    {
        // The marker scales with the port: an outer diameter of 90 gives a 30-long arrow, while a
        // port with no size falls back to 12, giving 4.
        double baseSize=2,diameter=value.OuterDiameter??value.InnerDiameter??value.Width??12;
        var length=Math.Max(baseSize,diameter/3);var normalEnd=value.Position+length*value.Outward;
        FeedBack.AddSelected(Line.MakeLine(value.Position,normalEnd));
        var x=PortGeometry.BaseX(value.Outward);
        // Two head strokes, each a quarter length back from the tip and 0.12 length to either side
        // along BaseX.
        foreach(var side in new[]{-1,1})FeedBack.AddSelected(Line.MakeLine(normalEnd,normalEnd-length*0.25*value.Outward+side*length*0.12*x));
        var circle=Ellipse.Construct();circle.SetCirclePlaneCenterRadius(new Plane(value.Position,value.Outward),value.Position,length*0.18);FeedBack.AddSelected(circle);
    }
    public override void OnMouseUp(MouseEventArgs e,IView view)
    {
        if(e.Button!=RalveLin.Substitutes.MouseButtons.Left||view.Model!=model)return;
        try
        {
            // A miss on the first click keeps face null and shows a hint. A hit moves to the
            // second step and keeps the face highlighted.
            if(face==null){face=PickFace(e,view).Face;if(face==null){Message=DialogText.Get("書き出し対象に選んだソリッドの面をクリックしてください。");Changed?.Invoke();return;}Prompt();FeedBack.ClearAll();FeedBack.AddSelected(face);return;}
            var value=PickPosition(e,view);
            if(value==null){Message=PointMode?DialogText.Get("接続面上の位置を指定してください。"):DialogText.Get("選択面の円または矩形の輪郭をクリックしてください。");Changed?.Invoke();return;}
            // Removing the action leads to OnRemoveAction, which raises Closed after Result is
            // set.
            Result=value;RemoveThisAction();
        }
        catch(Exception error){Message=error.Message;Changed?.Invoke();}
    }
    /// <summary>
    /// Clearing Result before removal lets Closed listeners tell a cancel from a finished pick.
    /// </summary>
    public void Cancel(){if(attached){Result=null;RemoveThisAction();}}
    public override bool OnEscape(){Cancel();return true;}
    public override void OnInactivate(RalveLin.Actions.Action? next,bool removing)
    {
        base.OnInactivate(next,removing);
        // Being replaced by any action other than an intermediate construction ends the pick, so
        // an external switch counts as a cancel.
        if(!removing&&next is not IIntermediateConstruction)Cancel();
    }
    public override void OnRemoveAction()
    {
        // Sets attached to false first, so a Cancel reached during teardown does nothing.
        attached=false;foreach(var r in roots)r.DidChangeEvent-=SourceChanged;model.GeoObjectRemovedEvent-=ModelRemoved;FeedBack.ClearAll();base.OnRemoveAction();Closed?.Invoke();
    }
}

using System;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Substitutes;

namespace CyneVia.Ifc;

public sealed partial class PortPickAction
{
    /// <summary>
    /// The export dialog this pick works for (the one that asked for a port pick when the action was made); the
    /// picked port goes back to it when the action closes.
    /// </summary>
    public ComponentExportForm? Source{get;}=ComponentExportForm.TakePendingPick();
    /// <summary>Forgets the picked face and any result, so nothing of this pick is used again.</summary>
    public void ClearInputs(){face=null;Result=null;if(attached)FeedBack.ClearAll();}
    /// <summary>A new pick on the same objects and model, for the next port of the same dialog.</summary>
    internal PortPickAction Again()=>new(roots,model);
    /// <summary>
    /// Screen distance (pixels) within which a click takes an edge of the chosen face.
    /// </summary>
    private const double EdgePickRadius=8;
    /// <summary>
    /// The port position for a click once the face is fixed: in point mode the (snapped) point on the face, else the
    /// centre of the circle or rectangle whose edge of the face lies nearest the click. Null when the click is off
    /// the face or no edge is near.
    /// </summary>
    private PortGeometryResult? PickPosition(MouseEventArgs e,IView view)
    {
        if(face==null)return null;
        if(PointMode)
        {
            var point=SnapPoint(e,view,out SnapPointFinder.DidSnapModes snap);
            if(snap==SnapPointFinder.DidSnapModes.DidNotSnap)
            {
                // Without a snap the point is where the pick ray meets the face.
                var ray=view.Projection.PointBeam(new System.Drawing.Point(e.X,e.Y));
                var hits=face.Surface.GetLineIntersection(ray.Location,ray.Direction).Where(uv=>{var p=uv;return face.Contains(ref p,true);})
                    .Select(uv=>face.Surface.PointAt(uv)).OrderBy(p=>(p-ray.Location)*ray.Direction.Normalized).ToArray();
                if(hits.Length==0)return null;
                point=hits[0];
            }
            else
            {
                // A snapped point counts only when it lies on the chosen face.
                var uv=face.Surface.PositionOf(point);
                if(!face.Contains(ref uv,true)||(face.Surface.PointAt(uv)|point)>Precision.eps*Math.Max(1,face.GetBoundingCube().Size))return null;
            }
            return PortGeometry.FromPoint(face,point);
        }
        var mouse=new GeoPoint2D(e.X,e.Y);
        Edge? nearest=null;double best=EdgePickRadius;
        foreach(var edge in face.AllEdges.Where(x=>x.Curve3D!=null))
            for(int i=0;i<=32;i++)
            {
                // The edge curve is sampled and each sample measured in window pixels.
                double d=view.Projection.WorldToWindow(edge.Curve3D!.PointAt(i/32.0))|mouse;
                if(d<best){best=d;nearest=edge;}
            }
        return nearest==null?null:PortGeometry.FromBoundary(face,nearest);
    }
}

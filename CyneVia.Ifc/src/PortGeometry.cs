/*
 * Derives the position, outward direction and optional circular or rectangular size of a
 * connection port from a picked face. Outward, BaseX and RollFor set the shared frame: a unit
 * normal, an in-plane reference axis, and a roll angle in degrees measured from that axis.
 * FromBoundary first tests the picked loop as a circle, then as a rectangle, and raises an error
 * when it is neither. Reverse rewrites a port's stored direction and roll in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace CyneVia.Ifc;

public static class PortGeometry
{
    /// <summary>
    /// Flips the surface normal when the face is not oriented outward, so the result points away
    /// from the solid.
    /// </summary>
    public static GeoVector Outward(Face face, GeoPoint position)
    {
        GeoVector normal=face.Surface.GetNormal(face.Surface.PositionOf(position)); if(!face.OrientedOutward) normal=-normal;
        if(normal.IsNullVector()) throw new InvalidOperationException(DialogText.Get("この位置の面方向を取得できません。別の位置を選択してください。"));
        return normal.Normalized;
    }
    public static PortGeometryResult FromPoint(Face face,GeoPoint point)=>new(point,Outward(face,point),null,null,null,null,null,0);
    /// <summary>
    /// The reference axis is the Z axis crossed with the normal, or the X axis when the normal is
    /// within about 26° of Z. This keeps the cross product away from zero.
    /// </summary>
    public static GeoVector BaseX(GeoVector normal)=>((Math.Abs(normal.z)<0.9?RalveLin.GeoVector.ZAxis:RalveLin.GeoVector.XAxis)^normal).Normalized;
    /// <summary>
    /// Gives the angle of widthDirection in the frame (BaseX, normal×BaseX). A width along BaseX
    /// gives 0; a width along the second axis gives 90.
    /// </summary>
    public static double RollFor(GeoVector normal,GeoVector widthDirection)
    {var x=BaseX(normal);var y=normal^x;return Math.Atan2(widthDirection*y,widthDirection*x)*180.0/Math.PI;}
    /// <summary>
    /// Rebuilds the width direction by rotating BaseX by Roll, then flips the normal and measures
    /// the roll again in the flipped normal's own frame. This keeps the width direction fixed in
    /// space.
    /// </summary>
    public static void Reverse(ConnectionPort port)
    {
        var axis=new GeoVector(port.Nx,port.Ny,port.Nz); if(axis.IsNullVector()) throw new InvalidOperationException(DialogText.Get("方向ベクトルを設定してください。")); axis.Norm();
        var width=ModOp.Rotate(axis,new SweepAngle(port.Roll*Math.PI/180))*BaseX(axis);
        port.Nx=-axis.x;port.Ny=-axis.y;port.Nz=-axis.z;port.Roll=RollFor(-axis,width);
    }
    public static PortGeometryResult FromBoundary(Face face,Edge picked)
    {
        if(face.Surface is not PlaneSurface) throw new InvalidOperationException(DialogText.Get("輪郭の中心を取得するには接続口の平面を選んでください。曲面では「面上の点」を利用できます。"));
        // Index 0 is the outline and later indices are holes, so loopIndex tells which kind of
        // loop was clicked.
        var loops=new List<Edge[]> {face.OutlineEdges}; for(int i=0;i<face.HoleCount;i++)loops.Add(face.HoleEdges(i));
        var loopIndex=loops.FindIndex(loop=>loop.Contains(picked)); if(loopIndex<0)throw new InvalidOperationException(DialogText.Get("選択した接続面の輪郭をクリックしてください。"));
        var loop=loops[loopIndex];
        if(Circle(loop,out var center,out var radius)){
            // A clicked hole gives only the inner diameter and a clicked outline only the outer
            // one. The other value is filled below only when a second concentric circle exists.
            double? innerDiameter=loopIndex>0?2*radius:null,outerDiameter=loopIndex==0?2*radius:null;
            // Only runs for faces with exactly one hole. For an outline of r=50 around a hole of
            // r=40, clicking either loop gives inner 80 and outer 100.
            for(int i=0;i<loops.Count;i++) if(loops.Count==2 && i!=loopIndex && Circle(loops[i],out var otherCenter,out var otherRadius) && !((center|otherCenter)>Math.Max(radius,1)*1e-6)){
                if(i==0 && otherRadius>radius) outerDiameter=2*otherRadius;
                if(loopIndex==0 && i>0 && otherRadius<radius) innerDiameter=2*otherRadius;
            }
            return new PortGeometryResult(center,Outward(face,center),"CIRCULAR",innerDiameter,outerDiameter,null,null,0);
        }
        if(Rectangle(loop,face,out center,out var widthAxis,out var width,out var height))
            return new PortGeometryResult(center,Outward(face,center),"RECTANGULAR",null,null,width,height,RollFor(Outward(face,center),widthAxis));
        throw new InvalidOperationException(DialogText.Get("この輪郭は円・矩形として認識できません。「面上の点」で位置を指定し、寸法を数値入力してください。"));
    }
    private static bool Circle(Edge[] loop,out GeoPoint center,out double radius)
    {
        // Every edge must be a circular arc with the same centre and radius, and a parallel or
        // antiparallel normal, within a tolerance relative to the radius.
        center=GeoPoint.Origin;radius=0; if(loop.Length==0||loop.Any(e=>e.Curve3D is not Ellipse{IsCircle:true}))return false;
        var circles=loop.Select(e=>(Ellipse)e.Curve3D!).ToArray();center=circles[0].Center;radius=circles[0].Radius;
        var tolerance=Math.Max(radius,1)*1e-6;
        foreach(var circle in circles)if((center|circle.Center)>tolerance||Math.Abs(circle.Radius-radius)>tolerance||Math.Abs(circle.Normal.Normalized*circles[0].Normal.Normalized)<0.999999)return false;
        // The arcs must sweep a full turn in total, for example two half arcs of π each.
        var angle=circles.Sum(c=>Math.Abs(c.SweepParameter));return Math.Abs(angle-2.0*Math.PI)<1e-5;
    }
    private static bool Rectangle(Edge[] loop,Face face,out GeoPoint center,out GeoVector widthAxis,out double width,out double height)
    {
        // Needs at least four straight edges; each edge is treated as one start/end pair in
        // points.
        center=GeoPoint.Origin;widthAxis=GeoVector.XAxis;width=height=0;if(loop.Length<4||loop.Any(e=>e.Curve3D is not Line))return false;
        var curves=loop.Select(e=>e.Curve3D!).ToArray();var longest=curves.OrderByDescending(c=>c.Length).First();if(longest.Length<1e-8)return false;
        // The longest edge sets the width axis, and the second axis lies in the face plane at
        // right angles to it.
        widthAxis=(longest.EndPoint-longest.StartPoint).Normalized;
        var reference=longest.StartPoint;var y=Outward(face,reference)^widthAxis;
        var xAxis=widthAxis;
        var points=curves.SelectMany(c=>new[]{c.StartPoint,c.EndPoint}).Select(p=>((p-reference)*xAxis,(p-reference)*y)).ToArray();
        var minX=points.Min(p=>p.Item1);var maxX=points.Max(p=>p.Item1);var minY=points.Min(p=>p.Item2);var maxY=points.Max(p=>p.Item2);
        // Width and height come from the bounding box of all endpoints in that frame. A 200×100
        // rectangle gives width 200 and height 100.
        width=maxX-minX;height=maxY-minY;var tol=Math.Max(Math.Max(width,height),1)*1e-6;
        if(width<=tol||height<=tol)return false;
        bool Limit(double v,double min,double max)=>Math.Abs(v-min)<tol||Math.Abs(v-max)<tol;
        for(int i=0;i<points.Length;i+=2){
            var p=points[i];var q=points[i+1];
            bool sameX=Math.Abs(p.Item1-q.Item1)<tol, sameY=Math.Abs(p.Item2-q.Item2)<tol;
            // Each edge must run parallel to one axis and lie on a side of the box, otherwise the
            // loop is rejected.
            if(!(sameX&&Limit(p.Item1,minX,maxX))&&!(sameY&&Limit(p.Item2,minY,maxY)))return false;
        }
        center=reference+(minX+maxX)/2*widthAxis+(minY+maxY)/2*y;return true;
    }
}

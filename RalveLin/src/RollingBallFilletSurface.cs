/*
 * Models a rolling-ball fillet surface whose u parameter crosses the ball's circular section, from
 * the primary contact point to the secondary one, and whose v parameter runs along the ball's
 * center curve. A v resolves to a section sample: the center, unit directions to both contacts,
 * their distances and the angle between them. EvaluateSectionPoint turns that sample and a u into
 * a point, and point, normal and triangulation queries build on that path. When continueForOffset
 * is set, a v outside [0,1] is served by ContinuedStation, which extrapolates the center on
 * offsets of both supports. The section caches, the u reversal flag and the display-normal sign
 * are shared state that Modify, CopyData and ReverseOrientation reset.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using RalveLin.GeoObject;
using RalveLin.Curve2D;

namespace RalveLin;

/// <summary>Rolling-ball fillet surface blending two contact supports along the ball's center curve.</summary>
[Serializable]
internal sealed partial class RollingBallFilletSurface : GeneralSweptCurve, ISerializable,
    IStructuredTriangulationSurface, IDisplayTriangulationPrecision, IDisplayNormalSurface
{
    /// <summary>
    /// Path of the ball's center; v in [0,1] maps to its parameter, and the fallback paths cast it
    /// to IDualSurfaceCurve to reach its offset supports and pcurves.
    /// </summary>
    private ICurve centerCurve;
    /// <summary>
    /// True when the primary side is the center curve's Surface1; it selects which dual-surface
    /// pcurve and surface count as primary.
    /// </summary>
    private bool primaryOnSurface1;
    /// <summary>
    /// Center curve in the parameter space of the primary offset support; its uv, evaluated on
    /// primaryContactSupport, gives the primary contact point for the same v.
    /// </summary>
    private ICurve2D primaryCenterPCurve;
    private ICurve2D secondaryCenterPCurve;
    private ISurface primaryContactSupport;
    private ISurface secondaryContactSupport;
    /// <summary>
    /// When true, every u is mapped to 1-u before evaluation, so u=0 lies on the secondary contact
    /// instead of the primary one.
    /// </summary>
    private bool reverseU;
    private double radius;
    /// <summary>
    /// Allows v (and u in evaluation) outside [0,1]; without it, parameters are clamped to the unit
    /// range.
    /// </summary>
    private bool continueForOffset;
    /// <summary>
    /// Lazily set to +1 or -1 by GetDisplayNormal; 0 means not yet computed, so every reset of this
    /// field forces a fresh comparison with the base normal.
    /// </summary>
    [NonSerialized] private int displayNormalSign;
    private const double AntipodalSinTolerance=1e-06;
    /// <summary>
    /// Not serialized and cleared on Modify and CopyData, so stale sections never outlive a
    /// geometry change.
    /// </summary>
    [NonSerialized] private SectionSample cachedSection;
    [NonSerialized] private SectionSample[] sectionCache;

    /// <summary>
    /// Reads the fields written by GetObjectData; the optional booleans fall back to defaults when
    /// their keys are absent, and the trace lines go to stderr only when the environment variable
    /// equals "1".
    /// </summary>
    private RollingBallFilletSurface(SerializationInfo info, StreamingContext context) : base(info, context) {
        bool readTrace=Environment.GetEnvironmentVariable("IXVITO_TRACE_READ_GALVONEX")=="1";
        if(readTrace) Console.Error.WriteLine("[GALVONEX read] RollingBallFilletSurface begin");
        centerCurve=(ICurve)info.GetValue("RollingCenterCurve",typeof(ICurve));
        try{primaryOnSurface1=info.GetBoolean("RollingPrimaryOnSurface1");}
        catch(SerializationException){ primaryOnSurface1=true; }
        try{reverseU=info.GetBoolean("RollingReverseU");}
        catch(SerializationException){ reverseU=false; }
        radius=info.GetDouble("RollingRadius");
        try{continueForOffset=info.GetBoolean("RollingContinueForOffset");}
        catch(SerializationException){ continueForOffset=false; }
        // If any pcurve or contact support key is missing, all four are rebuilt from the center
        // curve's dual-surface definition instead.
        try{
            primaryCenterPCurve=(ICurve2D)info.GetValue("RollingPrimaryCenterPCurve",typeof(ICurve2D));
            secondaryCenterPCurve=(ICurve2D)info.GetValue("RollingSecondaryCenterPCurve",typeof(ICurve2D));
            primaryContactSupport=(ISurface)info.GetValue("RollingPrimaryContactSupport",typeof(ISurface));
            secondaryContactSupport=(ISurface)info.GetValue("RollingSecondaryContactSupport",typeof(ISurface));
        } catch(SerializationException) {
            GetOrderedCenterPCurves(centerCurve,primaryOnSurface1,out primaryCenterPCurve,out secondaryCenterPCurve);
            // The dual-surface supports are offset surfaces; an OffsetSurface is unwrapped to its
            // BaseSurface so the contact supports sit at distance radius from the center, not on
            // it.
            GetContactDefinition(centerCurve,primaryOnSurface1,out ISurface primaryOffset,out _,out ISurface secondaryOffset,out _);
            primaryContactSupport=primaryOffset is OffsetSurface primaryCompatibilityOffset
                ?primaryCompatibilityOffset.BaseSurface:primaryOffset;
            secondaryContactSupport=secondaryOffset is OffsetSurface secondaryCompatibilityOffset
                ?secondaryCompatibilityOffset.BaseSurface:secondaryOffset;
        }
        if(readTrace) Console.Error.WriteLine("[GALVONEX read] RollingBallFilletSurface completed");
    }

    /// <summary>
    /// Builds the circular arc of the section at v=0: centered on the center curve's start point,
    /// it starts in the primary contact direction and sweeps the angle to the secondary contact. It
    /// throws for a missing curve, a radius not above Precision.eps, a contact on the center,
    /// collinear directions, or an angle within eps of 0 or pi.
    /// </summary>
    private static Ellipse CreateInitialSection(ICurve centerCurve,ICurve2D primaryCenterPCurve,ICurve2D secondaryCenterPCurve,
                                                ISurface primaryContactSupport,ISurface secondaryContactSupport,
                                                double radius) {
        if(centerCurve==null||!(radius>Precision.eps)) throw new ArgumentException("Invalid rolling-ball fillet definition.");
        GeoPoint center=centerCurve.StartPoint;
        GeoPoint primary=ContactPoint(primaryContactSupport,primaryCenterPCurve,0.0);
        GeoPoint secondary=ContactPoint(secondaryContactSupport,secondaryCenterPCurve,0.0);
        GeoVector toPrimary=primary-center, toSecondary=secondary-center;
        if(toPrimary.IsNullVector()||toSecondary.IsNullVector()) throw new ArgumentException("Degenerate rolling-ball section.");
        toPrimary.Norm(); toSecondary.Norm();
        // The cross product is the arc plane's normal; xAxis lies in that plane perpendicular to
        // toPrimary, so the arc turns from toPrimary toward toSecondary.
        GeoVector normal=toPrimary^toSecondary;
        if(normal.IsNullVector()) throw new ArgumentException("Collinear rolling-ball section.");
        normal.Norm();
        GeoVector xAxis=normal^toPrimary; xAxis.Norm();
        // The dot product is clamped to [-1,1] so rounding never makes Acos return NaN.
        double angle=Math.Acos(Math.Max(-1.0,Math.Min(1.0,toPrimary*toSecondary)));
        if(!(angle>Precision.eps)||angle>=System.Math.PI-Precision.eps)
            throw new ArgumentException("Invalid rolling-ball section angle.");
        Plane plane=new(center,toPrimary,xAxis);
        Ellipse section=Ellipse.Construct();
        section.SetArcPlaneCenterRadiusAngles(plane,center,radius,0.0,angle);
        return section;
    }

    /// <summary>
    /// Decides the primary/secondary order purely by reference identity of the supplied offset
    /// surfaces against the curve's Surface1 and Surface2; equal but distinct instances are
    /// rejected.
    /// </summary>
    private static bool DeterminePrimaryOnSurface1(ICurve centerCurve,ISurface primaryOffsetSupport,ISurface secondaryOffsetSupport) {
        if(!(centerCurve is IDualSurfaceCurve supports)||primaryOffsetSupport==null||secondaryOffsetSupport==null)
            throw new ArgumentException("Rolling-ball center curve must retain both offset supports.");
        if(ReferenceEquals(supports.Surface1,primaryOffsetSupport)&&ReferenceEquals(supports.Surface2,secondaryOffsetSupport))
            return true;
        if(ReferenceEquals(supports.Surface2,primaryOffsetSupport)&&ReferenceEquals(supports.Surface1,secondaryOffsetSupport))
            return false;
        throw new ArgumentException("Rolling-ball center curve does not own the supplied offset supports.");
    }

    /// <summary>
    /// Returns a clone of the plain 3D curve behind a DualSurfaceCurve, or a clone of the given
    /// curve otherwise; a null Curve3D raises ArgumentException.
    /// </summary>
    private static ICurve SerializableCenterCurve(ICurve centerCurve) {
        if(centerCurve==null) throw new ArgumentNullException(nameof(centerCurve));
        ICurve curve=centerCurve is DualSurfaceCurve&&centerCurve is IDualSurfaceCurve dual?dual.Curve3D:centerCurve;
        if(curve==null) throw new ArgumentException("Rolling-ball center curve is unavailable.");
        return (ICurve)curve.Clone();
    }

    /// <summary>
    /// Returns clones of the two pcurves ordered primary first; either missing pcurve throws.
    /// </summary>
    private static void GetOrderedCenterPCurves(ICurve centerCurve,bool primaryIsSurface1,
                                                out ICurve2D primaryPCurve,out ICurve2D secondaryPCurve) {
        if(!(centerCurve is IDualSurfaceCurve dualSurfaceCurve))
            throw new InvalidOperationException("Rolling-ball center curve lost its dual-surface definition.");
        primaryPCurve=primaryIsSurface1?dualSurfaceCurve.Curve2D1?.Clone():dualSurfaceCurve.Curve2D2?.Clone();
        secondaryPCurve=primaryIsSurface1?dualSurfaceCurve.Curve2D2?.Clone():dualSurfaceCurve.Curve2D1?.Clone();
        if(primaryPCurve==null||secondaryPCurve==null)
            throw new InvalidOperationException("Rolling-ball center pcurves are unavailable.");
    }

    /// <summary>
    /// Like GetOrderedCenterPCurves but also returns the offset surfaces, and hands out the curve's
    /// own pcurve instances without cloning.
    /// </summary>
    private static void GetContactDefinition(ICurve centerCurve,bool primaryIsSurface1,
                                             out ISurface primaryOffset,out ICurve2D primaryPCurve,
                                             out ISurface secondaryOffset,out ICurve2D secondaryPCurve) {
        if(!(centerCurve is IDualSurfaceCurve supports))
            throw new InvalidOperationException("Rolling-ball center curve lost its dual-surface definition.");
        primaryOffset=primaryIsSurface1?supports.Surface1:supports.Surface2;
        primaryPCurve=primaryIsSurface1?supports.Curve2D1:supports.Curve2D2;
        secondaryOffset=primaryIsSurface1?supports.Surface2:supports.Surface1;
        secondaryPCurve=primaryIsSurface1?supports.Curve2D2:supports.Curve2D1;
        if(primaryPCurve==null||secondaryPCurve==null)
            throw new InvalidOperationException("Rolling-ball center pcurves are unavailable.");
    }

    /// <summary>
    /// Evaluates the center pcurve at v and reads the contact support at that same uv.
    /// </summary>
    private static GeoPoint ContactPoint(ISurface contactSupport,ICurve2D centerPCurve,double v) {
        GeoPoint2D centerUv=centerPCurve.PointAt(v);
        if(contactSupport==null) {
            throw new InvalidOperationException("Rolling-ball contact support is unavailable.");
        }
        return contactSupport.PointAt(centerUv);
    }
    internal bool ContinuesForOffset=>continueForOffset;
    /// <summary>
    /// Returns a clone with the continuation flag set; the receiver itself keeps its flag.
    /// </summary>
    internal RollingBallFilletSurface WithOffsetContinuation() {
        RollingBallFilletSurface continuation=(RollingBallFilletSurface)Clone();
        continuation.continueForOffset=true;
        return continuation;
    }
    /// <summary>
    /// Exposes the live support, center curve, radius and reversal references, not copies.
    /// </summary>
    internal (ISurface primary,ISurface secondary,ICurve center,double radius,bool reversed) ContactDefinition =>
        (primaryContactSupport,secondaryContactSupport,centerCurve,radius,reverseU);

    /// <summary>
    /// Computes the raw section at v: a continued station outside [0,1] when continuing, otherwise
    /// the clamped v on the center curve and both pcurves. Directions are normalized after their
    /// lengths are taken; a contact coinciding with the center throws.
    /// </summary>
    private void SectionData(double v,out GeoPoint center,out GeoVector primaryDirection,out GeoVector secondaryDirection,
                             out double primaryLength,out double secondaryLength,out double angle,out double sinAngle) {
        GeoPoint primaryContact,secondaryContact;
        if(continueForOffset&&(v<0||v>1)) {
            ContinuedStation(v,out center,out GeoPoint2D primaryUv,out GeoPoint2D secondaryUv);
            primaryContact=primaryContactSupport.PointAt(primaryUv);
            secondaryContact=secondaryContactSupport.PointAt(secondaryUv);
        } else {
            v=Math.Max(0,Math.Min(1,v));
            center=centerCurve.PointAt(v);
            primaryContact=ContactPoint(primaryContactSupport,primaryCenterPCurve,v);
            secondaryContact=ContactPoint(secondaryContactSupport,secondaryCenterPCurve,v);
        }
        primaryDirection=primaryContact-center;
        secondaryDirection=secondaryContact-center;
        if(primaryDirection.IsNullVector()||secondaryDirection.IsNullVector())
            throw new InvalidOperationException("Degenerate rolling-ball contact rail.");
        primaryLength=primaryDirection.Length;
        secondaryLength=secondaryDirection.Length;
        primaryDirection.Norm();
        secondaryDirection.Norm();
        double dot=Math.Max(-1.0,Math.Min(1.0,primaryDirection*secondaryDirection));
        angle=Math.Acos(dot);
        sinAngle=Math.Sin(angle);
    }

    /// <summary>
    /// A supported offset should extend by the continuation of the supporting profiles.  This station
    /// is the exact rolling-ball center offset by <c>sign(N_primary.(C-P)) radius</c>; no arc length is
    /// clamped and no offset is computed by polygonal chording.
    /// </summary>
    private void ContinuedStation(double parameter,out GeoPoint center,out GeoPoint2D firstUV,out GeoPoint2D secondUV) {
        // Local recursive test: planes, NURBS, real cylinders, ring tori (major radius above minor
        // plus eps) and nested rolling fillets whose own supports pass the same test.
        bool Supported(ISurface s)=>s is NurbsSurface || s is PlaneSurface ||
            (s is CylindricalSurface cylindrical && cylindrical.IsRealCylinder) ||
            (s is ToroidalSurface torus && Math.Abs(torus.MajorRadius)>Math.Abs(torus.MinorRadius)+Precision.eps)||
            (s is RollingBallFilletSurface nested && Supported(nested.primaryContactSupport)&&Supported(nested.secondaryContactSupport));
        if(!Supported(primaryContactSupport)||!Supported(secondaryContactSupport))
            throw new InvalidOperationException("Rolling continuation support is unsupported.");
        // Extrapolates from the nearer end a (0 or 1) using a finite difference over 0.0001. For
        // parameter 1.2: a=1, b=0.9999, scale=0.0001, and the step factor (1.2-1)/0.0001 = 2000
        // multiplies the end difference.
        double a=parameter<0?0:1,b=a==0?0.0001:.9999,scale=a-b;
        center=centerCurve.PointAt(a);
        GeoVector tangent=(center-centerCurve.PointAt(b))/scale;
        // The extrapolated distance must not exceed the ball diameter; a longer reach or a zero
        // tangent is rejected as outside the local support range.
        if(tangent.IsNullVector()||Math.Abs(parameter-a)*tangent.Length>radius*2)
            throw new SurfaceContinuationException("Rolling continuation exceeds local support range.");
        GeoPoint2D oldFirstUV=primaryCenterPCurve.PointAt(a), oldSecondUV=secondaryCenterPCurve.PointAt(a);
        // Signed distances from the end center to each contact along the support normal; their
        // absolute values must match radius to within 1e-6 before the sign is used to pick the
        // offset side.
        double firstSigned=(center-primaryContactSupport.PointAt(oldFirstUV))*primaryContactSupport.GetNormal(oldFirstUV).Normalized;
        double secondSigned=(center-secondaryContactSupport.PointAt(oldSecondUV))*secondaryContactSupport.GetNormal(oldSecondUV).Normalized;
        const double tolerance=1.0e-06;
        if(Math.Abs(Math.Abs(firstSigned)-radius)>tolerance||Math.Abs(Math.Abs(secondSigned)-radius)>tolerance)
            throw new InvalidOperationException("Rolling continuation has inconsistent contact radii.");
        ISurface first=primaryContactSupport.GetOffsetSurface(Math.Sign(firstSigned)*radius);
        ISurface second=secondaryContactSupport.GetOffsetSurface(Math.Sign(secondSigned)*radius);
        // Both uv positions are extrapolated linearly from the same end difference, then refined
        // together with the predicted center on the two offset supports.
        firstUV=oldFirstUV+((parameter-a)/scale)*(oldFirstUV-primaryCenterPCurve.PointAt(b));
        secondUV=oldSecondUV+((parameter-a)/scale)*(oldSecondUV-secondaryCenterPCurve.PointAt(b));
        GeoPoint predicted=center+(parameter-a)*tangent;
        // Accepts the refined station only if the center lies within 1e-8 of both offset supports
        // and no farther from the prediction than the extrapolated step plus tolerance.
        if(!InterpolatedDualSurfaceCurve.TryRefineStation(first,second,predicted,tangent,ref firstUV,ref secondUV,out center,0.0)
           ||(first.PointAt(firstUV)|center)>1e-8||(second.PointAt(secondUV)|center)>1e-8
           ||(center|predicted)>Math.Abs(parameter-a)*tangent.Length+tolerance)
            throw new SurfaceContinuationException("Rolling continuation did not converge on both supports.");
    }

    protected override bool DeferSweepFrame => true;

    /// <summary>
    /// Builds the in-plane direction perpendicular to the primary direction for near-antipodal
    /// sections, where the secondary direction cannot define the plane. Its sign is fixed by
    /// comparing the v=0 plate normal with the sweep curve's midpoint direction, projected off the
    /// primary direction, so all sections turn the same way as the stored section.
    /// </summary>
    private GeoVector SectionArcTangent(SectionSample section) {
        GeoVector tangent=centerCurve.DirectionAt(section.Parameter)^section.PrimaryDirection;
        if(tangent.IsNullVector()) throw new InvalidOperationException("Antipodal rolling-ball section has no stable guide frame.");
        tangent.Norm();
        SectionData(0.0,out GeoPoint center,out GeoVector primary,out _,out _,out _,out _,out _);
        GeoVector plateNormal=centerCurve.DirectionAt(0.0)^primary;
        GeoVector reference=SweepCurve.PointAt(.5)-center; reference-=(reference*primary)*primary;
        if(plateNormal.IsNullVector()||reference.IsNullVector())
            throw new InvalidOperationException("Antipodal rolling-ball construction section is degenerate.");
        plateNormal.Norm(); reference.Norm();
        if(plateNormal*reference<0.0) tangent.Reverse();
        return tangent;
    }

    /// <summary>
    /// True only when the contacts are nearly opposite: angle above pi/2 and sine at most 1e-6.
    /// </summary>
    private static bool UseAntipodalFrame(double angle,double sinAngle) =>
        angle>System.Math.PI/2.0&&Math.Abs(sinAngle)<=1.0e-6;

    /// <summary>
    /// Maps u to a point: u is clamped unless continuing, reversed if needed, turned into a
    /// direction by rotating the primary direction through t*Angle, and scaled by a smoothstep
    /// blend of the two contact distances.
    /// </summary>
    private GeoPoint EvaluateSectionPoint(double parameter,SectionSample section) {
        double t=continueForOffset?parameter:Math.Max(0,Math.Min(1,parameter));
        if(reverseU) t=1-t;
        GeoVector unit;
        if(UseAntipodalFrame(section.Angle,section.SinAngle)) {
            GeoVector tangent=SectionArcTangent(section);
            unit=System.Math.Cos(t*section.Angle)*section.PrimaryDirection+
                 System.Math.Sin(t*section.Angle)*tangent;
            unit.NormIfNotNull();
        } else if(Math.Abs(section.SinAngle)<=1e-12) {
            unit=(1-t)*section.PrimaryDirection+t*section.SecondaryDirection;
            unit.NormIfNotNull();
        } else {
            // Gram-Schmidt step: the secondary direction minus its primary component, normalized,
            // is the unit perpendicular, so t=1 gives cos(Angle)*primary +
            // sin(Angle)*perpendicular, which is the secondary direction.
            double dot=Math.Max(-1,Math.Min(1,section.PrimaryDirection*section.SecondaryDirection));
            GeoVector projection=section.SecondaryDirection-dot*section.PrimaryDirection;
            projection.NormIfNotNull();
            unit=Math.Cos(t*section.Angle)*section.PrimaryDirection+Math.Sin(t*section.Angle)*projection;
            unit.NormIfNotNull();
        }
        // Smoothstep p = 3t^2 - 2t^3 has zero slope at both ends; t=0 gives the primary length,
        // t=1 the secondary length, t=0.5 gives p=0.5, the mean of both.
        double p=t*t*(3-2*t);
        double length=(1-p)*section.PrimaryLength+p*section.SecondaryLength;
        return section.Center+length*unit;
    }

    /// <summary>
    /// Resolves the section once and returns a closure over it, so repeated u evaluations at one v
    /// skip the section lookup.
    /// </summary>
    internal Func<double,GeoPoint> CreateSectionEvaluator(double v) {
        SectionSample section=GetSectionSample(v);
        return u=>EvaluateSectionPoint(u,section);
    }

    public override GeoPoint PointAt(GeoPoint2D uv) => EvaluateSectionPoint(uv.x,GetSectionSample(uv.y));

    /// <summary>
    /// Maps a point of this surface's u=0 or u=1 edge (within 1e-10 after reversal) to the uv of
    /// target. The same support instance uses the source uv directly; any other target must match
    /// the support's geometry via SameGeometry, and the result must land within 1e-9 of this
    /// surface's point.
    /// </summary>
    internal bool TryGetContactParameter(double boundaryU,double v,ISurface target,out GeoPoint2D uv) {
        uv=GeoPoint2D.Origin;
        double boundary=reverseU?1-boundaryU:boundaryU;
        if(Math.Min(Math.Abs(boundary),Math.Abs(boundary-1))>1e-10) return false;
        ISurface contactSupport=boundary<.5?primaryContactSupport:secondaryContactSupport;
        ICurve2D centerPCurve=boundary<.5?primaryCenterPCurve:secondaryCenterPCurve;
        if(contactSupport==null||centerPCurve==null) return false;
        GeoPoint2D sourceUv;
        // Outside [0,1] in continuation mode, the support uv comes from the continued station
        // rather than the pcurve, whose parameter range would be exceeded.
        if(continueForOffset&&(v<0||v>1)) {
            ContinuedStation(v,out _,out GeoPoint2D firstUV,out GeoPoint2D secondUV);
            sourceUv=boundary<.5?firstUV:secondUV;
        } else sourceUv=centerPCurve.PointAt(v);
        if(ReferenceEquals(contactSupport,target)) uv=sourceUv;
        else {
            BoundingRect sourceBounds=centerPCurve.GetExtent();
            target.GetNaturalBounds(out double umin,out double umax,out double vmin,out double vmax);
            if(!contactSupport.SameGeometry(sourceBounds,target,new BoundingRect(umin,vmin,umax,vmax),1e-9,out ModOp2D fromContact)) return false;
            uv=fromContact*sourceUv;
        }
        return uv.IsValid&&(target.PointAt(uv)|PointAt(new GeoPoint2D(boundaryU,v)))<=1e-9;
    }

    /// <summary>
    /// Returns the contact boundary as an interval of the exact center pcurve, transformed into the
    /// parameter space of the target surface.
    /// </summary>
    internal bool TryGetContactCurve(double boundaryU,double from,double to,ISurface target,out ICurve2D result) {
        result=null;
        if(continueForOffset&&(from<0||from>1||to<0||to>1)) {
            if(!TryGetContactParameter(boundaryU,from,target,out _)||!TryGetContactParameter(boundaryU,to,target,out _)) return false;
            result=new ContinuedContactCurve(this,target,boundaryU,from,to);
            return true;
        }
        if(!TryGetContactParameter(boundaryU,from,target,out _)||!TryGetContactParameter(boundaryU,to,target,out _)) return false;
        double boundary=reverseU?1-boundaryU:boundaryU;
        ISurface contactSupport=boundary<.5?primaryContactSupport:secondaryContactSupport;
        ICurve2D contactCurve=boundary<.5?primaryCenterPCurve:secondaryCenterPCurve;
        // The pcurve extent serves as bounds for both surfaces, and the resulting 2D map is
        // applied to the pcurve interval between from and to.
        if(!contactSupport.SameGeometry(contactCurve.GetExtent(),target,contactCurve.GetExtent(),1e-9,out ModOp2D transform)) return false;
        ICurve2D untransformed=new Curve2DInterval(contactCurve,from,to);
        result=RalveLin.Shapes.Border.GetIndependentlyModifiedCurve(untransformed,transform);
        return result!=null;
    }

    /// <summary>
    /// For a cylindrical contact support and a cylindrical target, finds the edge point's uv on the
    /// support offset by offset, with the sign flipped when this surface's normal opposes the
    /// support normal at the contact.
    /// </summary>
    internal bool TryGetCylinderOffsetContactParameter(double boundaryU,double v,double offset,ISurface target,out GeoPoint2D uv) {
        uv=GeoPoint2D.Origin;
        double boundary=reverseU?1-boundaryU:boundaryU;
        if(Math.Min(Math.Abs(boundary),Math.Abs(boundary-1))>1e-10 || !(target is CylindricalSurface)) return false;
        ISurface contact=boundary<.5?primaryContactSupport:secondaryContactSupport;
        if(!(contact is CylindricalSurface)||
           !TryGetContactParameter(boundaryU,v,contact,out GeoPoint2D contactUv)) return false;
        double signedU=GetNormal(new GeoPoint2D(boundaryU,v))*contact.GetNormal(contactUv)<0?-1.0:1.0;
        // A fixed unit-sized box around the origin is used as the parameter bounds for the
        // cylinder comparison.
        BoundingRect line=new(-1,-1,1,1);
        if(!contact.GetOffsetSurface(signedU*offset).SameGeometry(line,target,line,1e-9,out ModOp2D transform)) return false;
        uv=transform*contactUv;
        return true;
    }

    /// <summary>
    /// Builds the offset contact curve as the pcurve interval mapped by the cylinder offset
    /// transform; only v inside [0,1] is accepted, and the sign is taken at the from end.
    /// </summary>
    internal bool TryGetCylinderOffsetContactCurve(double boundaryU,double from,double to,double offset,ISurface target,out ICurve2D curve) {
        curve=null;
        if(from<0||from>1||to<0||to>1||!TryGetCylinderOffsetContactParameter(boundaryU,from,offset,target,out _)||
           !TryGetCylinderOffsetContactParameter(boundaryU,to,offset,target,out _)) return false;
        double boundary=reverseU?1-boundaryU:boundaryU;
        ISurface contact=boundary<.5?primaryContactSupport:secondaryContactSupport;
        ICurve2D contactCurve=boundary<.5?primaryCenterPCurve:secondaryCenterPCurve;
        GeoPoint2D start=contactCurve.PointAt(from);
        double signedU=GetNormal(new GeoPoint2D(boundaryU,from))*contact.GetNormal(start)<0?-1.0:1.0;
        BoundingRect line=new(-1,-1,1,1);
        if(!contact.GetOffsetSurface(signedU*offset).SameGeometry(line,target,line,1e-9,out ModOp2D transform)) return false;
        curve=RalveLin.Shapes.Border.GetIndependentlyModifiedCurve(new Curve2DInterval(contactCurve,from,to),transform);
        return curve!=null;
    }

    /// <summary>
    /// Seeds from the closest of 45 samples (9 v stations by 5 u values) over v in [0,1], widened
    /// to usedArea's v range when continuing. A damped Gauss-Newton refinement returns if it lands
    /// within 1e-9; otherwise the base projection is clamped, refined, and the closer of the two is
    /// kept.
    /// </summary>
    public override GeoPoint2D PositionOf(GeoPoint point) {
        GeoPoint objective=point;
        double vmin=0,vmax=1;
        if(continueForOffset&&!usedArea.IsEmpty()&&!usedArea.IsInfinite&&!usedArea.IsInvalid()) {
            vmin=Math.Min(vmin,usedArea.Bottom);
            vmax=Math.Max(vmax,usedArea.Top);
        }
        GeoPoint2D best=GeoPoint2D.Origin;
        double bestDistance=double.MaxValue;
        for(int strip=0;strip<=8;strip++) {
            double v=vmin+(vmax-vmin)*strip/8;
            System.Func<double,GeoPoint> section=CreateSectionEvaluator(v);
            for(int j=0;j<=4;j++) {
                double d=section(j/4d)|point;
                if(d<bestDistance) { bestDistance=d; best=new GeoPoint2D(j/4d,v); }
            }
        }
        const double closeTolerance=1e-9;
        GeoPoint2D newtonPosition=Improve(best);
        if(newtonPosition.IsValid&&(PointAt(newtonPosition)|point)<=closeTolerance) return newtonPosition;

        GeoPoint2D generalPosition;
        try { generalPosition=base.PositionOf(point); }
        catch(SurfaceContinuationException) when(continueForOffset) { return newtonPosition; }
        if(!generalPosition.IsValid) return newtonPosition.IsValid?newtonPosition:generalPosition;
        generalPosition=new GeoPoint2D(Math.Max(0,Math.Min(1,generalPosition.x)),
                                       Math.Clamp(generalPosition.y,vmin,vmax));
        GeoPoint2D generalPositionAfterNewton=Improve(generalPosition);
        return(PointAt(generalPositionAfterNewton)|point)<(PointAt(generalPosition)|point)
            ?generalPositionAfterNewton:generalPosition;

        // Solves the 2x2 normal equations of the tangent plane for a step and halves it up to 12
        // times until the distance drops; it stops after 24 iterations, a near-singular system, or
        // a step that cannot reduce the distance.
        GeoPoint2D Improve(GeoPoint2D seed) {
            GeoPoint2D position=new(Math.Clamp(seed.x,0,1),Math.Clamp(seed.y,vmin,vmax));
            double distance=PointAt(position)|objective;
            for(
                int iteration=0;
                iteration<24&&distance>1e-10;
                iteration++)
            {
                DerivationAt(
                    position,
                    out GeoPoint curvePoint,
                    out GeoVector derivativeU,
                    out GeoVector derivativeV);
                double a=derivativeU*derivativeU;
                double b=derivativeU*derivativeV;
                double c=derivativeV*derivativeV;
                double determinant=a*c-b*b;
                // A determinant at or below 1e-14 of a*c means the derivatives are almost parallel
                // and the step would be meaningless.
                if(!double.IsFinite(determinant) || determinant<=a*c*1.0E-14)
                    break;
                GeoVector residual=objective-curvePoint;
                GeoVector2D raw=new(
                    (residual*derivativeU*c-residual*derivativeV*b)/determinant,
                    (residual*derivativeV*a-residual*derivativeU*b)/determinant);
                bool moved=false;
                for(int half=0;half<12;half++) {
                    GeoPoint2D candidate=position+Math.Pow(0.5,half)*raw;
                    if(!candidate.IsValid)
                        break;
                    candidate=new GeoPoint2D(
                        Math.Clamp(candidate.x,0,1),
                        Math.Clamp(candidate.y,vmin,vmax));
                    double candidateDistance=PointAt(candidate)|objective;
                    if(candidateDistance<distance) {
                        position=candidate;
                        distance=candidateDistance;
                        moved=true;
                        break;
                    }
                }
                if(!moved)
                    break;
            }
            return position;
        }
    }

    /// <summary>
    /// Tries a sampled section for planes tangent to a cylindrical support first; any exception
    /// there is only traced and the base intersection is used.
    /// </summary>
    public override IDualSurfaceCurve[] GetPlaneIntersection(PlaneSurface pl,double umin,double umax,double vmin,double vmax,double precision) {
        try {
            if(TryTangentCylinderSection(pl,umin,umax,vmin,vmax,out IDualSurfaceCurve tangentSection))
                return [tangentSection];
        } catch(Exception ex) {
            if(Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION")=="1")
                Console.WriteLine("[RollingSection] bounded continuation: "+ex);
        }
        IDualSurfaceCurve[] sections=base.GetPlaneIntersection(pl,umin,umax,vmin,vmax,precision);
        Plane cutter=new(pl.Location,pl.DirectionX,pl.DirectionY);
        for(int sectionIndex=0;sectionIndex<sections.Length;sectionIndex++) {
            ICurve2D curveOnRolling=sections[sectionIndex].GetCurveOnSurface(this);
            if(curveOnRolling==null) continue;
            BoundingRect parameterExtent=curveOnRolling.GetExtent();
            // A section lying exactly on the boundary strip v=vmin or v=vmax is replaced by an
            // exact iso-v line when the plane holds the strip's center and both spanning
            // directions of its arc.
            foreach(double boundaryV in new[]{vmin,vmax}) {
                if(Math.Abs(parameterExtent.Bottom-boundaryV)>1e-9||Math.Abs(parameterExtent.Top-boundaryV)>1e-9)
                    continue;
                SectionSample boundaryStrip=GetSectionSample(boundaryV);
                GeoVector invariant=UseAntipodalFrame(boundaryStrip.Angle,boundaryStrip.SinAngle)?
                    SectionArcTangent(boundaryStrip):boundaryStrip.SecondaryDirection;
                if(Math.Abs(cutter.Distance(boundaryStrip.Center))>Precision.eps||
                   Math.Abs(cutter.Normal*boundaryStrip.PrimaryDirection)>1e-10||
                   Math.Abs(cutter.Normal*invariant)>1e-10)
                    continue;
                // The iso-v line covers the section's u extent clipped to the requested u range
                // and to [0,1]; an empty span keeps the base section.
                double section0=Math.Max(umin,Math.Max(0,parameterExtent.Left));
                double section1=Math.Min(umax,Math.Min(1,parameterExtent.Right));
                if(section1<=section0) continue;
                ICurve2D analyticRollingCurve=new Line2D(new GeoPoint2D(section0,boundaryV),new GeoPoint2D(section1,boundaryV));
                ICurve planeCurve=Make3dCurve(analyticRollingCurve);
                ICurve2D planeCurveOnCutter=pl.GetProjectedCurve(planeCurve,precision);
                sections[sectionIndex]=new DualSurfaceCurve(planeCurve,this,analyticRollingCurve,pl,planeCurveOnCutter);
                break;
            }
        }
        return sections;
    }

    /// <summary>
    /// For two real cylindrical supports and a plane tangent to at least one (axis parallel to the
    /// plane, at cylinder radius from it), samples 257 u columns and finds the single v root of the
    /// plane distance in each. The points become an interpolated dual-surface curve checked at 1025
    /// samples.
    /// </summary>
    private bool TryTangentCylinderSection(PlaneSurface pl,double umin,double umax,double vmin,double vmax,out IDualSurfaceCurve result) {
        bool Reject(string reason) {
            if(Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION")=="1")
                Console.WriteLine("[RollingSection] "+reason);
            return false;
        }
        result=null;
        if(!(primaryContactSupport is CylindricalSurface primary)||!primary.IsRealCylinder||
           !(secondaryContactSupport is CylindricalSurface secondary)||!secondary.IsRealCylinder)
            return false;

        umin=Math.Max(0,umin); umax=Math.Min(1,umax); vmin=Math.Max(0,vmin); vmax=Math.Min(1,vmax);
        if(!(umax>umin)||!(vmax>vmin)) return false;

        Plane plane=pl.Plane;
        // Parallel means the axis direction has a normal component below 1e-10; tangency means the
        // axis-to-plane distance equals RadiusX within eps.
        bool CylinderCoincidesWithPlane(CylindricalSurface cylinder) {
            Axis axis=((ICylinder)cylinder).Axis;
            return Math.Abs(plane.Normal*axis.Direction.Normalized)<1e-10&&
                   Math.Abs(Math.Abs(plane.Distance(axis.Location))-cylinder.RadiusX)<Precision.eps;
        }
        if(!CylinderCoincidesWithPlane(primary)&&
           !CylinderCoincidesWithPlane(secondary))
            return false;

        const int uSteps=256,vSteps=16;
        const int bisections=60;
        double rootTolerance=Precision.eps*1e-3;
        List<GeoPoint> points=new(uSteps+1);
        List<GeoPoint2D> primaryUvs=new(uSteps+1);
        List<GeoPoint2D> secondaryUvs=new(uSteps+1);
        BoundingRect uvBounds=BoundingRect.EmptyBoundingRect;
        for(int ui=0;ui<=uSteps;ui++) {
            double u=umin+(umax-umin)*ui/uSteps;
            double Residual(double v)=>plane.Distance(PointAt(new GeoPoint2D(u,v)));
            List<double> roots=new();
            // Each u column scans 16 v intervals: an exact near-zero sample is a root, a sign
            // change is bisected 60 times, and two successive near-zero samples reject the column
            // as a non-isolated root.
            double previousV=vmin,previous=Residual(previousV);
            if(Math.Abs(previous)<=rootTolerance) roots.Add(previousV);
            for(int vi=1;vi<=vSteps;vi++) {
                double currentV=vmin+(vmax-vmin)*vi/vSteps;
                double current=Residual(currentV);
                if(!double.IsFinite(previous)||!double.IsFinite(current))
                    return false;
                if(Math.Abs(current)<=rootTolerance) {
                    if(Math.Abs(previous)<=rootTolerance) return Reject($"nonisolated root u={u}");
                    roots.Add(currentV);
                }
                else if(Math.Abs(previous)>rootTolerance&&previous*current<0) {
                    double from=previousV,to=currentV,fromResidual=previous;
                    for(int bisection=0;bisection<bisections;bisection++) {
                        double midpoint=0.5*(from+to),midpointResidual=Residual(midpoint);
                        if(fromResidual*midpointResidual<=0) to=midpoint;
                        else { from=midpoint; fromResidual=midpointResidual; }
                    }
                    roots.Add(0.5*(from+to));
                }
                // Any column with more than one root, or with none at the end, rejects the whole
                // section so that ambiguous branches are never joined.
                if(roots.Count>1) return Reject($"multiple roots u={u}");
                previousV=currentV; previous=current;
            }
            if(roots.Count!=1) return Reject($"missing root u={u}");
            GeoPoint2D uv=new(u,roots[0]);
            GeoPoint point=PointAt(uv);
            if(Math.Abs(plane.Distance(point))>rootTolerance) return Reject($"root residual={plane.Distance(point)} uv={uv}");
            GeoPoint2D cuttingUv=pl.PositionOf(point);
            points.Add(point);
            primaryUvs.Add(uv);
            secondaryUvs.Add(cuttingUv);
            uvBounds.MinMax(cuttingUv);
        }
        // Coinciding first and last points mean the section would close on itself or collapse,
        // which this path does not build.
        if((points[0]|points[points.Count-1])<Precision.eps)
            return false;

        // Inflate the cutting-plane parameter bounds by their own size (at least one).
        uvBounds.Inflate(Math.Max(1,uvBounds.Size));
        BoundingRect sourceUvBounds=new(umin,vmin,umax,vmax);
        InterpolatedDualSurfaceCurve candidate=new(this,sourceUvBounds,pl,uvBounds,
                                                   points,primaryUvs,secondaryUvs,true);
        ICurve2D candidateOnRolling=((IDualSurfaceCurve)candidate).GetCurveOnSurface(this);
        // The rebuilt curve on this surface must stay inside the source uv box and within 0.1 eps
        // of the plane at every sample.
        for(int sample=0;sample<=1024;sample++) {
            GeoPoint2D uv=candidateOnRolling.PointAt(sample/1024.0);
            if(!uv.IsValid||!sourceUvBounds.ContainsEps(uv,1e-9)||
               Math.Abs(plane.Distance(PointAt(uv)))>Precision.eps*.1)
                return Reject($"dual residual={plane.Distance(PointAt(uv))} uv={uv}");
        }
        result=candidate;
        if(Environment.GetEnvironmentVariable("IXVITO_TRACE_SECTION")=="1")
            Console.WriteLine($"[RollingSection] accepted {candidate.StartPoint} -> {candidate.EndPoint}");
        return true;
    }

    /// <summary>
    /// One percent of the radius, at least 1e-5; a radius of 2 gives 0.02.
    /// </summary>
    double IDisplayTriangulationPrecision.MinimumDisplayTriangulationPrecision=>
        Math.Max(Math.Abs(radius)*.01,.00001);

    /// <summary>
    /// The normal is the unit radial direction from the section center; its sign is set once by
    /// comparing the radial direction at (0.5,0.5) with the base sweep normal there.
    /// </summary>
    private GeoVector GetDisplayNormal(GeoPoint2D uv,SectionSample section) {
        GeoVector outward=EvaluateSectionPoint(uv.x,section)-section.Center;
        outward.NormIfNotNull();
        if(displayNormalSign==0) {
            GeoPoint2D sample=new(0.5,0.5);
            SectionSample sampleSection=GetSectionSample(sample.y);
            GeoVector sampleOutward=EvaluateSectionPoint(sample.x,sampleSection)-sampleSection.Center;
            GeoVector analytic=base.GetNormal(sample);
            displayNormalSign=analytic*sampleOutward<0?-1:1;
        }
        return displayNormalSign>=0?outward:-outward;
    }
    public override GeoVector GetNormal(GeoPoint2D uv) =>
        GetDisplayNormal(uv,GetSectionSample(uv.y));
    GeoVector IDisplayNormalSurface.GetDisplayNormal(GeoPoint2D uv) =>
        GetDisplayNormal(uv,GetSectionSample(uv.y));

    IStructuredTriangulationEvaluator IStructuredTriangulationSurface.CreateStructuredTriangulationEvaluator() =>
        new RollingStructuredTriangulationEvaluator(this);

    /// <summary>
    /// Analytic derivative in u: the product rule on length times unit direction, with dp = 6u(1-u)
    /// from the smoothstep; reversal flips the sign since d(1-u)/du = -1.
    /// </summary>
    public override GeoVector UDirection(GeoPoint2D uv) {
        double u=continueForOffset?uv.x:Math.Max(0,Math.Min(1,uv.x));
        double sign=1;
        if(reverseU) { u=1-u; sign=-1; }
        SectionData(uv.y,out GeoPoint center,out GeoVector primary,out GeoVector secondary,out double primaryLength,
                    out double secondaryLength,out double angle,out double sinAngle);
        double p=u*u*(3-2*u), dp=6*u*(1-u);
        double length=(1-p)*primaryLength+p*secondaryLength;
        double dLength=dp*(secondaryLength-primaryLength);
        GeoVector unit,dUnit;
        if(UseAntipodalFrame(angle,sinAngle)) {
            SectionSample boundarySection=new(Math.Max(0,Math.Min(1,uv.y)),center,primary,secondary,
                                              primaryLength,secondaryLength,angle,sinAngle);
            GeoVector tangent=SectionArcTangent(boundarySection);
            unit=Math.Cos(u*angle)*primary+Math.Sin(u*angle)*tangent;
            dUnit=angle*(-Math.Sin(u*angle)*primary+Math.Cos(u*angle)*tangent);
        } else if(Math.Abs(sinAngle)<=1e-12) {
            unit=(1-u)*primary+u*secondary;
            unit.NormIfNotNull();
            dUnit=secondary-primary;
        } else {
            // Slerp form of the direction, equal to the Gram-Schmidt rotation in
            // EvaluateSectionPoint; its u derivative is the next line.
            unit=Math.Sin((1-u)*angle)/sinAngle*primary+Math.Sin(u*angle)/sinAngle*secondary;
            dUnit=angle/sinAngle*(-Math.Cos((1-u)*angle)*primary+Math.Cos(u*angle)*secondary);
        }
        return sign*(dLength*unit+length*dUnit);
    }
    /// <summary>
    /// Central difference over v with step 1e-5; at a clamped end it becomes one-sided, e.g. v=0
    /// uses v0=0 and v1=1e-5.
    /// </summary>
    public override GeoVector VDirection(GeoPoint2D uv) {
        const double h=1e-5;
        double v0=continueForOffset?uv.y-h:Math.Max(0,uv.y-h), v1=continueForOffset?uv.y+h:Math.Min(1,uv.y+h);
        if(v1-v0<=1e-12) return GeoVector.NullVector;
        return (PointAt(new GeoPoint2D(uv.x,v1))-PointAt(new GeoPoint2D(uv.x,v0)))/(v1-v0);
    }

    public override ICurve FixedU(double u,double vmin,double vmax)=>
        Make3dCurve(new Line2D(new GeoPoint2D(u,vmin),new GeoPoint2D(u,vmax)));
    public override ICurve FixedV(double v,double umin,double umax)=>
        Make3dCurve(new Line2D(new GeoPoint2D(umin,v),new GeoPoint2D(umax,v)));
    /// <summary>
    /// Wraps a clone of the 2D curve, so later changes to the caller's curve do not reach the 3D
    /// curve.
    /// </summary>
    public override ICurve Make3dCurve(ICurve2D curve2d) {
        if(curve2d==null) return null;
        return new SurfaceCurve(this,curve2d.Clone());
    }

    /// <summary>
    /// The sweep clone is passed as the last constructor argument, and the continuation flag is
    /// copied through the initializer.
    /// </summary>
    public override ISurface Clone() => new RollingBallFilletSurface(centerCurve.Clone(),primaryCenterPCurve.Clone(),
        secondaryCenterPCurve.Clone(),primaryContactSupport.Clone(),secondaryContactSupport.Clone(),
        primaryOnSurface1,reverseU,radius,SweepCurve.Clone()){continueForOffset=continueForOffset};

    /// <summary>Exact parallel surface of a full rolling-ball blend on two elementary rail supports.</summary>
    public override ISurface GetOffsetSurface(double offset) {
        // The exact path covers only plane and real-cylinder supports; every other case, and any
        // failed check below, defers to the base offset.
        bool Elementary(ISurface support)=>support is PlaneSurface||
            (support is CylindricalSurface cylinder&&cylinder.IsRealCylinder);
        if(!double.IsFinite(offset)||!Elementary(primaryContactSupport)||!Elementary(secondaryContactSupport))
            return base.GetOffsetSurface(offset);

        GeoPoint2D sample=new(.5,.5);
        GeoPoint contact=PointAt(sample),center=centerCurve.PointAt(.5);
        GeoVector toCenter=contact-center;
        // Positive when the normal at (0.5,0.5) points away from the ball center; then the offset
        // grows the radius, otherwise it shrinks it. Radius 5 with offset 1 gives 6 or 4.
        double centerSign=GetNormal(sample)*toCenter;
        if(Math.Abs(centerSign)<Precision.eps) return base.GetOffsetSurface(offset);
        double newRadius=radius+(centerSign>0?offset:-offset);
        if(!(newRadius>Precision.eps)) return base.GetOffsetSurface(offset);
        ISurface newFirst=primaryContactSupport.GetOffsetSurface(offset);
        ISurface newSecond=secondaryContactSupport.GetOffsetSurface(offset);
        const double relativeTolerance=1e-10;
        double tolerance=Math.Max(radius,newRadius)*relativeTolerance;
        // Checks nine stations v=0,1/8,...,1: each old contact must be at radius from the center,
        // and the offset support at the same uv must sit on the scaled radial ray.
        for(int sample2=0;sample2<=8;sample2++) {
            double v=sample2/8.0;
            GeoPoint centerPoint=centerCurve.PointAt(v);
            foreach((ISurface contactSupport,ISurface offsetSupport,ICurve2D centerPCurve) in new[]{
                (primaryContactSupport,newFirst,primaryCenterPCurve),
                (secondaryContactSupport,newSecond,secondaryCenterPCurve)}) {
                GeoPoint2D centerUv=centerPCurve.PointAt(v);
                GeoPoint oldContact=contactSupport.PointAt(centerUv);
                GeoVector outward=oldContact-centerPoint;
                if(Math.Abs((oldContact|centerPoint)-radius)>tolerance||
                   (offsetSupport.PointAt(centerUv)|(centerPoint+(newRadius/radius)*outward))>tolerance)
                    return base.GetOffsetSurface(offset);
            }
        }
        // The new section arc is built from the offset supports and new radius and passed where
        // Clone passes the sweep curve.
        ICurve newCenter=CreateInitialSection(centerCurve,primaryCenterPCurve,secondaryCenterPCurve,
                                              newFirst,newSecond,newRadius);
        return new RollingBallFilletSurface(centerCurve.Clone(),primaryCenterPCurve.Clone(),secondaryCenterPCurve.Clone(),
            newFirst,newSecond,primaryOnSurface1,reverseU,newRadius,newCenter){continueForOffset=continueForOffset};
    }
    /// <summary>
    /// The pcurves stay unchanged while the supports and curves are transformed and the radius
    /// scales by m.Factor.
    /// </summary>
    public override ISurface GetModified(ModOp m) => new RollingBallFilletSurface(centerCurve.CloneModified(m),
        primaryCenterPCurve.Clone(),secondaryCenterPCurve.Clone(),primaryContactSupport.GetModified(m),
        secondaryContactSupport.GetModified(m),primaryOnSurface1,reverseU,radius*m.Factor,SweepCurve.CloneModified(m))
        {continueForOffset=continueForOffset};
    public override void Modify(ModOp m) {
	        cachedSection=null; sectionCache=null;
        // The sweep clone is taken before centerCurve is replaced so the sweep definition is reset
        // from the transformed pair.
        ICurve newSweep=SweepCurve.CloneModified(m);
        centerCurve=centerCurve.CloneModified(m);
        primaryContactSupport.Modify(m);
        secondaryContactSupport.Modify(m);
        radius*=m.Factor;
        displayNormalSign=0;
        ResetSweepDefinition(newSweep,centerCurve,false);
    }
    public override void CopyData(ISurface copyFrom) {
        // Deep-copies every field from the other surface, then rebuilds the sweep from the copied
        // center curve.
        if(!(copyFrom is RollingBallFilletSurface other)) throw new ArgumentException("Surface type mismatch.");
        cachedSection=null; sectionCache=null;
        centerCurve=other.centerCurve.Clone(); primaryOnSurface1=other.primaryOnSurface1;
        primaryCenterPCurve=other.primaryCenterPCurve.Clone(); secondaryCenterPCurve=other.secondaryCenterPCurve.Clone();
        primaryContactSupport=other.primaryContactSupport.Clone(); secondaryContactSupport=other.secondaryContactSupport.Clone();
        reverseU=other.reverseU; radius=other.radius;
        continueForOffset=other.continueForOffset;
        displayNormalSign=0;
        ResetSweepDefinition(other.SweepCurve.Clone(),centerCurve,false);
    }

    public override bool SameGeometry(BoundingRect thisBounds,ISurface other,BoundingRect otherBounds,double precision,
                                      out ModOp2D firstToSecond) {
        if(!(other is RollingBallFilletSurface rhs)) return base.SameGeometry(thisBounds,other,otherBounds,precision,out firstToSecond);
        // Surfaces that disagree on continuation only agree inside the unit square, so bounds
        // reaching outside it return false.
        if(continueForOffset!=rhs.continueForOffset&&
           (thisBounds.Left<0||thisBounds.Right>1||thisBounds.Bottom<0||thisBounds.Top>1||
            otherBounds.Left<0||otherBounds.Right>1||otherBounds.Bottom<0||otherBounds.Top>1)) {
            firstToSecond=ModOp2D.Null; return false;
        }

        // Maps u to 1-u: scale u by -1, then translate by 1.
        ModOp2D reverseU01=ModOp2D.Translate(1,0)*ModOp2D.Scale(-1,1);
        ModOp2D ownU=reverseU?reverseU01:ModOp2D.Identity;
        ModOp2D otherU=rhs.reverseU?reverseU01:ModOp2D.Identity;
        firstToSecond=ModOp2D.Null;
        // Compare the underlying sweeps with the u reversal of both surfaces removed.
        if(!base.SameGeometry(thisBounds.GetModified(ownU),rhs,otherBounds.GetModified(otherU),precision,out ModOp2D geometricTransform))
            return false;

        // Compose this surface's u reversal, the base transform and the other surface's u reversal,
        // then verify the result on sample points.
        ModOp2D firstTransform=otherU*geometricTransform*ownU;
        BoundingRect domain=thisBounds;
        if(domain.IsEmpty()||domain.IsInvalid()||domain.IsInfinite) domain=new BoundingRect(0,0,1,1);
        double geometryPrecision=precision>0?precision:Precision.eps;
        // Nine interior probes at the quarter points of the domain must map to points within
        // precision of each other.
        for(int leftIndex=1;leftIndex<=3;leftIndex++)
            for(int vIndex=1;vIndex<=3;vIndex++) {
                GeoPoint2D probe=new(domain.Left+domain.Width*leftIndex/4.0,domain.Bottom+domain.Height*vIndex/4.0);
                if((PointAt(probe)|rhs.PointAt(firstTransform*probe))>geometryPrecision) return false;
            }

        firstToSecond=firstTransform;
        return true;
    }
    /// <summary>
    /// Flipping reverseU invalidates the cached normal sign and secondary data; the returned map u
    /// -&gt; 1-u carries old parameters to new ones.
    /// </summary>
    public override ModOp2D ReverseOrientation() {
        reverseU=!reverseU; displayNormalSign=0; InvalidateSecondaryData(); return ModOp2D.Translate(1,0)*ModOp2D.Scale(-1,1);
    }

    void ISerializable.GetObjectData(SerializationInfo info,StreamingContext context) {
        // Keep the base sweep in the same slots as GeneralSweptCurve.
        info.AddValue("ToSweep",SweepCurve,SweepCurve.GetType());
        info.AddValue("Along",AlongCurve,AlongCurve.GetType());
        // The base slots get fixed values: an invalid normal, v range 0 to 1 and no parallel
        // transport.
        info.AddValue("Normal",GeoVector.Invalid,typeof(GeoVector));
        info.AddValue("Vmin",0.0,typeof(double));info.AddValue("Vmax",1.0,typeof(double));
        info.AddValue("UseParallelTransport",false,typeof(bool));
        // These keys are the ones the deserialization constructor reads, including the optional
        // ones it defaults.
        info.AddValue("RollingCenterCurve",centerCurve,centerCurve.GetType());
        info.AddValue("RollingPrimaryOnSurface1",primaryOnSurface1,typeof(bool));
        info.AddValue("RollingPrimaryCenterPCurve",primaryCenterPCurve,primaryCenterPCurve.GetType());
        info.AddValue("RollingSecondaryCenterPCurve",secondaryCenterPCurve,secondaryCenterPCurve.GetType());
        info.AddValue("RollingPrimaryContactSupport",primaryContactSupport,primaryContactSupport.GetType());
        info.AddValue("RollingSecondaryContactSupport",secondaryContactSupport,secondaryContactSupport.GetType());
        info.AddValue("RollingReverseU",reverseU,typeof(bool));
        info.AddValue("RollingRadius",radius,typeof(double)); info.AddValue("RollingContinueForOffset",continueForOffset,typeof(bool));
    }

    /// <summary>
    /// Immutable snapshot of one section, so evaluators can hold it while evaluating many u values.
    /// </summary>
    private sealed class SectionSample {
        internal readonly double Parameter;
        internal readonly GeoPoint Center;
        internal readonly GeoVector PrimaryDirection;
        internal readonly GeoVector SecondaryDirection;
        internal readonly double PrimaryLength;
        internal readonly double SecondaryLength;
        internal readonly double Angle;
        internal readonly double SinAngle;
        internal SectionSample(double parameter,GeoPoint center,GeoVector primaryDirection,GeoVector secondaryDirection,
                               double primaryLength,double secondaryLength,double angle,double sinAngle) {
            Parameter=parameter; Center=center; PrimaryDirection=primaryDirection; SecondaryDirection=secondaryDirection;
            PrimaryLength=primaryLength; SecondaryLength=secondaryLength;
            Angle=angle; SinAngle=sinAngle;
        }
    }

    /// <summary>Exact contact curve continued with the same rolling-ball center law in a strip.</summary>
    [Serializable]
    private sealed class ContinuedContactCurve:Curve2D.GeneralCurve2D,ISerializable {
        /// <summary>
        /// owner and target are clones taken at construction, so later changes to the originals do
        /// not move this curve.
        /// </summary>
        RollingBallFilletSurface owner;ISurface target;double u,from,to;ModOp2D transform=ModOp2D.Identity;
        internal ContinuedContactCurve(RollingBallFilletSurface owner,ISurface target,double u,double from,double to){this.owner=(RollingBallFilletSurface)owner.Clone();this.target=target.Clone();this.u=u;this.from=from;this.to=to;}
        private ContinuedContactCurve(SerializationInfo info,StreamingContext c):base(info,c){
            owner=(RollingBallFilletSurface)info.GetValue("Owner",typeof(RollingBallFilletSurface));
            target=(ISurface)info.GetValue("Target",typeof(ISurface)); u=info.GetDouble("U");from=info.GetDouble("From");to=info.GetDouble("To");
            transform=(ModOp2D)info.GetValue("Transform",typeof(ModOp2D));
        }
        /// <summary>
        /// Maps t in [0,1] linearly to v between from and to, asks the owner for the contact uv,
        /// then applies the accumulated transform; a failed lookup throws.
        /// </summary>
        public override GeoPoint2D PointAt(double t) {
            if(!owner.TryGetContactParameter(u,from+(to-from)*t,target,out GeoPoint2D uv)) throw new SurfaceContinuationException("Continued contact unavailable.");
            return transform*uv;
        }
        /// <summary>
        /// Central difference with step 1e-5 on each side of t.
        /// </summary>
        public override GeoVector2D DirectionAt(double t)=>1/(2*1e-5)*(PointAt(t+1e-5)-PointAt(t-1e-5));
        public override ICurve2D Clone()=>new ContinuedContactCurve(owner,target,u,from,to){transform=transform};
        public override void Copy(ICurve2D source){var other=(ContinuedContactCurve)source;owner=(RollingBallFilletSurface)other.owner.Clone();target=other.target.Clone();u=other.u;from=other.from;to=other.to;transform=other.transform;ClearTriangulation();}
        public override void Reverse(){double old=to;to=from;from=old;ClearTriangulation();}
        public override ICurve2D Trim(double a,double b)=>a==b?null:new ContinuedContactCurve(owner,target,u,from+(to-from)*a,from+(to-from)*b){transform=transform};
        /// <summary>
        /// A split point at or outside the ends returns a single clone.
        /// </summary>
        public override ICurve2D[] Split(double p)=>p<=0||p>=1?new[] { Clone() }:new ICurve2D[] { Trim(0,p),Trim(p,1) };
        public override ICurve2D GetModified(ModOp2D m){var result=(ContinuedContactCurve)Clone();result.transform=m*transform;return result;}
        public override void Move(double x,double y){transform=ModOp2D.Translate(x,y)*transform;ClearTriangulation();}
        void ISerializable.GetObjectData(SerializationInfo info,StreamingContext context){base.GetObjectData(info,context);info.AddValue("Owner",owner);info.AddValue("Target",target);info.AddValue("U",u);info.AddValue("From",from);info.AddValue("To",to);info.AddValue("Transform",transform);}
    }

    /// <summary>
    /// Caches sections by clamped v and points by exact (u,v) pairs, so a grid shares evaluation
    /// across neighboring triangles.
    /// </summary>
    private sealed class RollingStructuredTriangulationEvaluator : IStructuredTriangulationEvaluator {
        private readonly RollingBallFilletSurface owner;
        private readonly Dictionary<double,SectionSample> sections=new();
        private readonly Dictionary<(double,double),GeoPoint> points=new();

        internal RollingStructuredTriangulationEvaluator(RollingBallFilletSurface owner) { this.owner=owner; }
        private SectionSample SectionAt(double v) {
            double clamped=owner.continueForOffset?v:Math.Max(0,Math.Min(1,v));
            if(!sections.TryGetValue(clamped,out SectionSample section)) {
                section=owner.GetSectionSample(clamped); sections.Add(clamped,section);
            }
            return section;
        }

        public GeoPoint PointAt(GeoPoint2D uv) {
            (double u,double v)=(uv.x,uv.y); GeoPoint point;
            if(!points.TryGetValue((u,v),out point)) { point=owner.EvaluateSectionPoint(u,SectionAt(v)); points.Add((u,v),point); }
            return point;
        }
        public GeoVector NormalAt(GeoPoint2D uv) => owner.GetDisplayNormal(uv,SectionAt(uv.y));
        /// <summary>
        /// Measures the deviation of the surface from the chord at s = 0.25, 0.5 and 0.75 between
        /// the two uv ends, returning the largest distance and where it occurred.
        /// </summary>
        public double MaxDist(GeoPoint2D startUv,GeoPoint startPoint,GeoPoint2D endUv,GeoPoint endPoint,out GeoPoint2D maxPoint) {
            double maximum=0; maxPoint=GeoPoint2D.Origin;
            for(double s=.25;s<1;s+=.25) {
                GeoPoint2D uv=new(startUv,endUv,s); double distance=Geometry.DistPL(PointAt(uv),startPoint,endPoint);
                if(distance>maximum) { maximum=distance; maxPoint=uv; }
            }
            return maximum;
        }
    }
}

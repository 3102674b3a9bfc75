using RalveLin.GeoObject;

namespace RalveLin;

/// <summary>The constructors and the section sampling of the rolling-ball fillet surface.</summary>
internal sealed partial class RollingBallFilletSurface {
    /// <summary>
    /// The complete definition: centre curve, the centre traces on both contact supports (in their
    /// parameter spaces), which contact is on Surface1 of the centre curve, the u direction, the radius
    /// and the section arc at v=0 (the sweep curve of the base).
    /// </summary>
    private RollingBallFilletSurface(ICurve centerCurve,ICurve2D primaryCenterPCurve,ICurve2D secondaryCenterPCurve,
                                     ISurface primaryContactSupport,ISurface secondaryContactSupport,
                                     bool primaryOnSurface1,bool reverseU,double radius,ICurve sweepCurve)
        : base(sweepCurve,SerializableCenterCurve(centerCurve)) {
        this.centerCurve=centerCurve;
        this.primaryCenterPCurve=primaryCenterPCurve;
        this.secondaryCenterPCurve=secondaryCenterPCurve;
        this.primaryContactSupport=primaryContactSupport;
        this.secondaryContactSupport=secondaryContactSupport;
        this.primaryOnSurface1=primaryOnSurface1;
        this.reverseU=reverseU;
        this.radius=radius;
    }

    /// <summary>
    /// A rolling-ball fillet from its centre curve (a dual-surface curve on the two offset supports),
    /// the contact supports, the centre traces on them and the radius. Without a section the arc at
    /// v=0 is built from the contacts.
    /// </summary>
    internal RollingBallFilletSurface(ICurve centerCurve,ISurface primaryOffsetSupport,ISurface secondaryOffsetSupport,
                                      ISurface primaryContactSupport,ISurface secondaryContactSupport,
                                      ICurve2D primaryCenterPCurve,ICurve2D secondaryCenterPCurve,double radius,ICurve section)
        : this(centerCurve,primaryCenterPCurve,secondaryCenterPCurve,primaryContactSupport,secondaryContactSupport,
               DeterminePrimaryOnSurface1(centerCurve,primaryOffsetSupport,secondaryOffsetSupport),false,radius,
               section??CreateInitialSection(centerCurve,primaryCenterPCurve,secondaryCenterPCurve,
                                             primaryContactSupport,secondaryContactSupport,radius)) {
    }

    /// <summary>
    /// The section (centre, contact directions, opening angle) at v. The last section is kept, so
    /// the repeated evaluation of one section (u varies, v stays) computes it once.
    /// </summary>
    private SectionSample GetSectionSample(double v) {
        double key=continueForOffset?v:System.Math.Max(0,System.Math.Min(1,v));
        SectionSample cached=cachedSection;
        if(cached!=null&&cached.Parameter==key) return cached;
        SectionData(key,out GeoPoint center,out GeoVector primaryDirection,out GeoVector secondaryDirection,
                    out double primaryLength,out double secondaryLength,out double angle,out double sinAngle);
        cached=new SectionSample(key,center,primaryDirection,secondaryDirection,primaryLength,secondaryLength,angle,sinAngle);
        cachedSection=cached;
        return cached;
    }
}

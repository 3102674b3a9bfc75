// Stands in for ACadSharp.Entities (ACadSharp is not served here): Entity with its common properties and the
// entity kinds the kernel's DXF files and translator use (LINE, ARC, CIRCLE, ELLIPSE, LWPOLYLINE, POLYLINE with
// VERTEX, SPLINE, TEXT, MTEXT, ATTRIB, ATTDEF, DIMENSION, HATCH, INSERT, POINT).
using System.Collections.Generic;
using ACadSharp.Tables;
using CSMath;

namespace ACadSharp.Entities
{
    /// <summary>
    /// A graphical object of a block record.
    /// </summary>
    public abstract class Entity : CadObject
    {
        /// <summary>The layer (group 8); null means layer "0".</summary>
        public Layer Layer { get; set; }
        /// <summary>The colour (groups 62, 420).</summary>
        public Color Color { get; set; } = Color.ByLayer;
        /// <summary>The line type name (group 6), "ByLayer" if not given.</summary>
        public string LineTypeName { get; set; } = "ByLayer";
        /// <summary>The line weight in 1/100 mm (group 370): -1 by layer, -2 by block, -3 default.</summary>
        public short LineWeight { get; set; } = -1;
        /// <summary>The extrusion direction (group 210).</summary>
        public XYZ Normal { get; set; } = new XYZ(0, 0, 1);
    }

    public class Line : Entity
    {
        public override string ObjectName { get { return "LINE"; } }
        public override string SubclassMarker { get { return "AcDbLine"; } }
        public XYZ StartPoint { get; set; }
        public XYZ EndPoint { get; set; }
    }

    public class Point : Entity
    {
        public override string ObjectName { get { return "POINT"; } }
        public override string SubclassMarker { get { return "AcDbPoint"; } }
        public XYZ Location { get; set; }
    }

    /// <summary>A circle in the plane of its normal (center in object coordinates).</summary>
    public class Circle : Entity
    {
        public override string ObjectName { get { return "CIRCLE"; } }
        public override string SubclassMarker { get { return "AcDbCircle"; } }
        public XYZ Center { get; set; }
        public double Radius { get; set; }
    }

    /// <summary>An arc: counterclockwise from StartAngle to EndAngle (radians here, degrees in the file).</summary>
    public class Arc : Circle
    {
        public override string ObjectName { get { return "ARC"; } }
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }
    }

    /// <summary>An ellipse or elliptical arc (center and major axis in world coordinates).</summary>
    public class Ellipse : Entity
    {
        public override string ObjectName { get { return "ELLIPSE"; } }
        public override string SubclassMarker { get { return "AcDbEllipse"; } }
        public XYZ Center { get; set; }
        /// <summary>The end of the major axis relative to the center (group 11).</summary>
        public XYZ MajorAxisEndPoint { get; set; }
        /// <summary>Minor to major axis ratio (group 40).</summary>
        public double RadiusRatio { get; set; } = 1.0;
        /// <summary>Start and end parameter in radians (groups 41, 42).</summary>
        public double StartParameter { get; set; }
        public double EndParameter { get; set; } = 2 * System.Math.PI;
    }

    /// <summary>A 2D polyline vertex with the bulge of the segment that starts at it.</summary>
    public class LwPolylineVertex
    {
        public XY Location { get; set; }
        public double Bulge { get; set; }
    }

    public class LwPolyline : Entity
    {
        public override string ObjectName { get { return "LWPOLYLINE"; } }
        public override string SubclassMarker { get { return "AcDbPolyline"; } }
        public bool IsClosed { get; set; }
        public double Elevation { get; set; }
        public List<LwPolylineVertex> Vertices { get; } = new List<LwPolylineVertex>();
    }

    /// <summary>
    /// A 3D polyline (a POLYLINE record with its VERTEX records and SEQEND).
    /// </summary>
    public class Polyline3D : Entity
    {
        public override string ObjectName
        {
            get { return "POLYLINE"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDb3dPolyline"; }
        }
        public bool IsClosed { get; set; }
        public List<XYZ> Vertices { get; } = new List<XYZ>();
        /// <summary>The bulge (42) of each vertex, in step with Vertices.</summary>
        public List<double> Bulges { get; } = new List<double>();
    }

    public class Spline : Entity
    {
        public override string ObjectName { get { return "SPLINE"; } }
        public override string SubclassMarker { get { return "AcDbSpline"; } }
        public int Degree { get; set; } = 3;
        /// <summary>Group 70: 1 closed, 2 periodic, 4 rational, 8 planar.</summary>
        public short Flags { get; set; }
        public List<double> Knots { get; } = new List<double>();
        public List<XYZ> ControlPoints { get; } = new List<XYZ>();
        /// <summary>The weights (group 41), empty if all are 1.</summary>
        public List<double> Weights { get; } = new List<double>();
        public List<XYZ> FitPoints { get; } = new List<XYZ>();
    }

    /// <summary>A single line text (TEXT).</summary>
    public class TextEntity : Entity
    {
        public override string ObjectName { get { return "TEXT"; } }
        public override string SubclassMarker { get { return "AcDbText"; } }
        public string Value { get; set; } = string.Empty;
        public XYZ InsertPoint { get; set; }
        /// <summary>The second alignment point (group 11), used when an alignment is set.</summary>
        public XYZ AlignmentPoint { get; set; }
        public double Height { get; set; } = 1.0;
        /// <summary>Rotation in radians (degrees in the file, group 50).</summary>
        public double Rotation { get; set; }
        public double WidthFactor { get; set; } = 1.0;
        public string Style { get; set; } = "Standard";
        /// <summary>Group 72: 0 left, 1 center, 2 right, 3 aligned, 4 middle, 5 fit.</summary>
        public short HorizontalAlignment { get; set; }
        /// <summary>Group 73: 0 baseline, 1 bottom, 2 middle, 3 top.</summary>
        public short VerticalAlignment { get; set; }
    }

    /// <summary>A block attribute of an INSERT (ATTRIB).</summary>
    public class AttributeEntity : TextEntity
    {
        public override string ObjectName { get { return "ATTRIB"; } }
        public override string SubclassMarker { get { return "AcDbAttribute"; } }
        public string Tag { get; set; } = string.Empty;
        /// <summary>Group 70: 1 invisible, 2 constant, 4 verify, 8 preset.</summary>
        public short Flags { get; set; }
    }

    /// <summary>A block attribute definition (ATTDEF).</summary>
    public class AttributeDefinition : AttributeEntity
    {
        public override string ObjectName { get { return "ATTDEF"; } }
        public override string SubclassMarker { get { return "AcDbAttributeDefinition"; } }
        public string Prompt { get; set; } = string.Empty;
    }

    /// <summary>A multi-line text (MTEXT).</summary>
    public class MText : Entity
    {
        public override string ObjectName { get { return "MTEXT"; } }
        public override string SubclassMarker { get { return "AcDbMText"; } }
        public string Value { get; set; } = string.Empty;
        public XYZ InsertPoint { get; set; }
        public double Height { get; set; } = 1.0;
        /// <summary>Rotation in radians (group 50 in degrees).</summary>
        public double Rotation { get; set; }
        /// <summary>Group 71: 1 top left ... 9 bottom right.</summary>
        public short AttachmentPoint { get; set; } = 1;
        public string Style { get; set; } = "Standard";
    }

    /// <summary>The kinds of dimension (group 70, low bits).</summary>
    public enum DimensionType
    {
        Linear = 0,
        Aligned = 1,
        Angular = 2,
        Diameter = 3,
        Radius = 4,
        Angular3Point = 5,
        Ordinate = 6
    }

    /// <summary>A dimension (DIMENSION) with its definition points.</summary>
    public class Dimension : Entity
    {
        public override string ObjectName { get { return "DIMENSION"; } }
        public override string SubclassMarker { get { return "AcDbDimension"; } }
        public DimensionType DimensionType { get; set; }
        /// <summary>The anonymous block holding the drawn dimension (group 2), may be null.</summary>
        public BlockRecord Block { get; set; }
        public string Style { get; set; } = "Standard";
        /// <summary>Group 10: on the dimension line (linear), the center (radius/diameter: the far chord point).</summary>
        public XYZ DefinitionPoint { get; set; }
        /// <summary>Group 11: the middle of the text.</summary>
        public XYZ TextMiddlePoint { get; set; }
        /// <summary>Group 13: first extension line origin.</summary>
        public XYZ FirstPoint { get; set; }
        /// <summary>Group 14: second extension line origin.</summary>
        public XYZ SecondPoint { get; set; }
        /// <summary>Group 15: the point on the curve (radius, diameter).</summary>
        public XYZ CurvePoint { get; set; }
        /// <summary>Group 16: the point on the arc of an angular dimension of two lines.</summary>
        public XYZ ArcPoint { get; set; }
        /// <summary>The rotation of a linear dimension in radians (group 50 in degrees).</summary>
        public double Rotation { get; set; }
        /// <summary>The text override (group 1); empty for the measurement, "&lt;&gt;" marks it inside.</summary>
        public string Text { get; set; } = string.Empty;
        /// <summary>An ordinate dimension of the x coordinate (bit 64 of group 70), else of the y coordinate.</summary>
        public bool IsOrdinateTypeX { get; set; }
    }

    /// <summary>A leader (LEADER): its vertices (groups 10) from the arrow on.</summary>
    public class Leader : Entity
    {
        public override string ObjectName { get { return "LEADER"; } }
        public override string SubclassMarker { get { return "AcDbLeader"; } }
        public List<XYZ> Vertices { get; } = new List<XYZ>();
        /// <summary>Group 71: the arrow is drawn.</summary>
        public bool ArrowHeadEnabled { get; set; } = true;
    }

    /// <summary>A filled triangle or quadrilateral (SOLID), its corners (groups 10..13) in the object coordinate system;
    /// the outline runs first, second, fourth, third corner.</summary>
    public class Solid : Entity
    {
        public override string ObjectName { get { return "SOLID"; } }
        public override string SubclassMarker { get { return "AcDbTrace"; } }
        public XYZ FirstCorner { get; set; }
        public XYZ SecondCorner { get; set; }
        public XYZ ThirdCorner { get; set; }
        public XYZ FourthCorner { get; set; }
    }

    /// <summary>A three or four sided face (3DFACE), its corners (groups 10..13) in world coordinates in their order.</summary>
    public class Face3D : Entity
    {
        public override string ObjectName { get { return "3DFACE"; } }
        public override string SubclassMarker { get { return "AcDbFace"; } }
        public XYZ FirstCorner { get; set; }
        public XYZ SecondCorner { get; set; }
        public XYZ ThirdCorner { get; set; }
        public XYZ FourthCorner { get; set; }
    }

    /// <summary>A hatch: closed boundary paths (polylines with bulges) and a pattern or solid fill.</summary>
    public class Hatch : Entity
    {
        /// <summary>A boundary path as a polyline (flag 2 of group 92).</summary>
        public class BoundaryPath
        {
            public bool IsOuter { get; set; } = true;
            public List<LwPolylineVertex> Vertices { get; } = new List<LwPolylineVertex>();
        }

        /// <summary>A line of the pattern (groups 53, 43/44, 45/46, 49), as the file gives it: scaled and turned.</summary>
        public class PatternLine
        {
            public double Angle { get; set; }
            public XY BasePoint { get; set; }
            public XY Offset { get; set; }
            public List<double> DashLengths { get; } = new List<double>();
        }

        public override string ObjectName { get { return "HATCH"; } }
        public override string SubclassMarker { get { return "AcDbHatch"; } }
        public string PatternName { get; set; } = "SOLID";
        public bool IsSolid { get; set; } = true;
        public double Elevation { get; set; }
        public double PatternAngle { get; set; }
        public double PatternScale { get; set; } = 1.0;
        public List<BoundaryPath> Paths { get; } = new List<BoundaryPath>();
        public List<PatternLine> PatternLines { get; } = new List<PatternLine>();
    }

    /// <summary>
    /// A block reference.
    /// </summary>
    public class Insert : Entity
    {
        public Insert(BlockRecord block)
        {
            Block = block;
        }
        public override string ObjectName
        {
            get { return "INSERT"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbBlockReference"; }
        }
        /// <summary>The referenced block record.</summary>
        public BlockRecord Block { get; set; }
        /// <summary>The attributes that follow the INSERT record (up to its SEQEND).</summary>
        public List<Entity> Attributes { get; } = new List<Entity>();
        public XYZ InsertPoint { get; set; }
        public double XScale { get; set; } = 1.0;
        public double YScale { get; set; } = 1.0;
        public double ZScale { get; set; } = 1.0;
        /// <summary>Rotation in radians (group 50 in degrees).</summary>
        public double Rotation { get; set; }
    }
}

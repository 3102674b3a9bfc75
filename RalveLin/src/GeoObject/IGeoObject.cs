/*
 * Declares the model-object contract that IGeoObjectImpl implements as a common base. There, hit
 * tests, ray positions and painting sample curves, go to the parts from Child or Decompose for
 * composites, and fall back to the extent otherwise.
 */
using System;
using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// An object of a model: curves, faces, solids, text, dimensions, hatches, blocks ...
    /// </summary>
    public partial interface IGeoObject
    {
        IGeoObjectOwner Owner { get; set; }
        Layer Layer { get; set; }
        Style Style { get; set; }
        UserData UserData { get; }
        bool IsVisible { get; set; }
        /// <summary>The named attributes this object refers to (layer, colour, line width ...).</summary>
        INamedAttribute[] Attributes { get; }
        string Description { get; }
        /// <summary>
        /// In the base, Layer, Style and user data edits fire WillChangeEvent before and
        /// DidChangeEvent after the change. A geometry change clones the object for undo only if
        /// either event has a listener.
        /// </summary>
        event ChangeDelegate WillChangeEvent;
        event ChangeDelegate DidChangeEvent;
        IGeoObject Clone();
        void CopyGeometry(IGeoObject toCopyFrom);
        void CopyAttributes(IGeoObject toCopyFrom);
        void Modify(ModOp m);
        BoundingCube GetBoundingCube();
        BoundingCube GetExtent(double precision);
        BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision);
        bool HitTest(ref BoundingCube cube, double precision);
        bool HitTest(Projection projection, BoundingRect rect, bool onlyInside);
        bool HitTest(Projection.PickArea area, bool onlyInside);
        double Position(GeoPoint fromHere, GeoVector direction, double precision);
        bool HasChildren();
        int NumChildren { get; }
        IGeoObject Child(int index);
        /// <summary>
        /// A null or empty list, or one holding the object itself, makes the base treat the object
        /// as having no parts.
        /// </summary>
        GeoObjectList Decompose();
        bool HasValidData();
        void UpdateAttributes(IAttributeListContainer alc);
        void PrePaintTo3D(IPaintTo3D paintTo3D);
        void PaintTo3D(IPaintTo3D paintTo3D);
        void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists);
        void PrepareDisplayList(double precision);
        void FindSnapPoint(SnapPointFinder spf);
        IPropertyEntry GetShowProperties(IFrame frame);
    }
}

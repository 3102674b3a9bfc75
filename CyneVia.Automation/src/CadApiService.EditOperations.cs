/*
 * Carries out edit requests on the open project, such as changing text, trimming, moving, copying
 * and arraying objects, setting attributes, editing layers and line styles, building clothoids and
 * saving a PNG preview. Most handlers check every parameter first, resolve the target entities and
 * check they are editable, and build changed clones or new objects before touching the drawing.
 * The change itself then runs inside Atomic, or ReversibleState for line styles, where both the
 * change and its undo are given. Layer edits also increment revision, and CoverageOperation routes
 * operation names to the style, clothoid and other handlers.
 */
using System.Drawing;
using System.Linq;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using ModelTranslation = RalveLin.Model;
using ProjectLayer = RalveLin.Attribute.Layer;
using SheetMetalPart = RalveLin.SheetMetal.SheetMetalPart;
using Path = System.IO.Path;

namespace CyneVia.Automation;

public sealed partial class CadApiService
{
    /// <summary>
    /// Each update must carry 1..32768 characters, and at most 100 entities are resolved. The loop
    /// pairs object i with update i, so it relies on the resolved array keeping the order of the
    /// requested ids.
    /// </summary>
    private IGeoObject[] UpdateText(UpdateTextParameters p)
    {
        if (p.Updates == null || p.Updates.Any(u => u == null || string.IsNullOrEmpty(u.Content) || u.Content.Length > 32768))
            throw Invalid("Provide text updates with 1..32768 characters per text.");
        var objects = ResolveEntities(p.Updates.Select(u => u.EntityId).ToArray(), 100);
        RequireEditable(objects);
        // The exact type test also rejects classes derived from Text.
        if (objects.Any(o => o.GetType() != typeof(Text) || ((Text)o).IsBlockAttributeDefinition))
            throw new CadApiException("unsupported_geometry", "Choose ordinary top-level Text objects, not block attributes.");
        Atomic(() => { for (var i = 0;i<objects.Length;i++)((Text)objects[i]).TextString=p.Updates[i].Content; });
        return objects;
    }
    /// <summary>
    /// The trim runs on a clone, and the clone is validated before its geometry is copied back. If
    /// trimming or validation throws, the entity is left as it was.
    /// </summary>
    private IGeoObject[] TrimCurve(TrimCurveParameters p)
    {
        var objects = ResolveEntities([p.EntityId], 1);
        RequireEditable(objects);
        Number(p.StartParameter, 0, 1); Number(p.EndParameter, 0, 1);
        // The parameters must differ by more than 1e-9, so equal values such as 0.5 and 0.5 are
        // rejected.
        if (p.EndParameter-p.StartParameter <= 1e-9) throw Invalid("Require 0 <= start < end <= 1.");
        var clone = objects[0].Clone(); if (clone is not ICurve curve) throw new CadApiException("unsupported_geometry", "Choose a curve.");
        curve.Trim(p.StartParameter,p.EndParameter);
        ValidateGeometry(clone);
        Atomic(() => objects[0].CopyGeometry(clone));
        return objects;
    }
    /// <summary>
    /// Every transform is applied to a clone of every object, in transform order, and each clone is
    /// validated before the drawing changes. When copy is false, the clones only serve as a check:
    /// the originals are changed by transforms[0] alone.
    /// </summary>
    private IGeoObject[] Transform(string[] ids, ModOp[] transforms, bool copy)
    {
        var objects=ResolveEntities(ids,1000); RequireEditable(objects);
        // The product is taken as long so it cannot overflow. For example, 10 objects with 100
        // transforms give 1000 results and pass, while 101 transforms are rejected.
        if((long)objects.Length*transforms.Length>1000) throw Invalid("Maximum 1000 resulting objects.");
        var prepared=transforms.SelectMany(t=>objects.Select(o=>{var c=o.Clone();c.Modify(t);ValidateGeometry(c);return c;})).ToArray();
        Atomic(()=>{ if(copy) AddObjects(prepared); else foreach(var o in objects) o.Modify(transforms[0]); });
        return copy?prepared:objects;
    }
    /// <summary>
    /// Any angle between -360000 and 360000 degrees is accepted and passed as a single transform.
    /// </summary>
    private IGeoObject[] Rotate(RotateParameters p)=>Transform(p.EntityIds,[ModOp.Rotate(Point(p.Center),Vector(p.Axis,true),SweepAngle.Deg(Number(p.AngleDegrees,-360000,360000)))],p.Copy);
    private IGeoObject[] Scale(ScaleParameters p)
    {
        Number(p.Factor,1e-6,1e6);
        // This resolves the ids a second time, before Transform, so that any solid read as a
        // sheet-metal part is turned away.
        if(ResolveEntities(p.EntityIds,1000).OfType<Solid>().Any(s=>SheetMetalPart.Read(s)!=null))
            throw new CadApiException("unsupported_geometry","Use sheet-metal dimensions to scale a recognized sheet-metal part.");
        return Transform(p.EntityIds,[ModOp.Scale(Point(p.Center),p.Factor)],p.Copy);
    }
    private IGeoObject[] Mirror(MirrorParameters p)=>Transform(p.EntityIds,[ModOp.ReflectPlane(new Plane(Point(p.PlaneOrigin),Vector(p.PlaneNormal,true)))],p.Copy);
    /// <summary>
    /// Count is the number of copies, and the offsets start at 0 or 1. With Count 3 the steps are
    /// 1, 2 and 3 times step, or 0, 1 and 2 times step when IncludeOriginalCopy is set. The 0 step
    /// gives a copy placed on top of the original.
    /// </summary>
    private IGeoObject[] LinearArray(LinearArrayParameters p)
    {
        if(p.Count is < 1 or > 1000)throw Invalid("Count must be 1..1000.");
        var step=Vector(p.Step,true);
        return Transform(p.EntityIds,Enumerable.Range(p.IncludeOriginalCopy?0:1,p.Count).Select(i=>ModOp.Translate(i*step)).ToArray(),true);
    }
    /// <summary>
    /// Copy i is rotated by i times StepDegrees, starting at i = 1. With Count 4 and 90 degrees the
    /// copies are at 90, 180, 270 and 360 degrees.
    /// </summary>
    private IGeoObject[] CircularArray(CircularArrayParameters p)
    {
        if(p.Count is < 1 or > 1000)throw Invalid("Count must be 1..1000.");
        var center=Point(p.Center);var axis=Vector(p.Axis,true);
        Number(p.StepDegrees,-360,360);
        return Transform(p.EntityIds,Enumerable.Range(1,p.Count).Select(i=>ModOp.Rotate(center,axis,SweepAngle.Deg(i*p.StepDegrees))).ToArray(),true);
    }
    /// <summary>
    /// A null attribute is left unchanged, and "ByLayer" maps to the library's from-layer pattern
    /// and width values. The code checks that every object supports every requested attribute
    /// before it changes any of them, so a mixed selection is either fully updated or not touched.
    /// </summary>
    private IGeoObject[] SetAttributes(SetAttributesParameters p)
    {
        var objects=ResolveEntities(p.EntityIds,1000);RequireEditable(objects);
        var layer=p.Layer==null?null:project.LayerList.Find(p.Layer)??throw Invalid("Layer does not exist.");
        if(layer?.Locked==true)throw new CadApiException("layer_locked","Target layer is locked.");
        var color=p.Color==null?null:ColorValue(p.Color,false);
        var pattern=p.LinePattern==null?null:p.LinePattern=="ByLayer"?LinePattern.LPfromLayer:project.LinePatternList.Find(p.LinePattern)??throw Invalid("Line pattern does not exist.");
        var width=p.LineWidth==null?null:p.LineWidth=="ByLayer"?LineWidth.LWfromLayer:project.LineWidthList.Find(p.LineWidth)??throw Invalid("Line width does not exist.");
        if(objects.Any(o=>(color!=null&&o is not IColorDef)||(pattern!=null&&o is not ILinePattern)||(width!=null&&o is not ILineWidth)))throw new CadApiException("unsupported_attribute","An object does not support a requested attribute.");
        Atomic(()=>{foreach(var o in objects){if(layer!=null)o.Layer=layer;if(color!=null)((IColorDef)o).ColorDef=color;if(pattern!=null)((ILinePattern)o).LinePattern=pattern;if(width!=null)((ILineWidth)o).LineWidth=width;}});
        return objects;
    }
    /// <summary>
    /// Creates the named layer, or updates it if it exists. Any property left null keeps the
    /// layer's present value, and the current layer only changes when MakeCurrent is set. The edit
    /// returns no objects because no geometry is changed.
    /// </summary>
    private IGeoObject[] SetLayer(SetLayerParameters p)
    {
        if(string.IsNullOrWhiteSpace(p.Name)||p.Name.Length>128||p.Name.Any(char.IsControl))throw Invalid("Layer name must contain 1..128 printable characters.");
        if(p.Transparency is < 0 or > 255)throw Invalid("Transparency must be 0..255.");
        var color=p.Color==null?null:ColorValue(p.Color,true);
        var pattern=p.LinePattern==null?null:project.LinePatternList.Find(p.LinePattern)??throw Invalid("Unknown line pattern.");
        var width=p.LineWidth==null?null:project.LineWidthList.Find(p.LineWidth)??throw Invalid("Unknown line width.");
        // Layer styles must be concrete values, since a ByLayer value on the layer itself would
        // point back to the layer.
        if((pattern!=null&&LinePattern.IsByLayer(pattern))||(width!=null&&LineWidth.IsByLayer(width)))throw Invalid("Layer styles cannot reference ByLayer.");
        var original=project.LayerList.Find(p.Name);var layer=original??new ProjectLayer(p.Name);
        var state=LayerState.Capture(project,layer,original!=null) with{
            Exists=true, Color=color??layer.ColorDef, Pattern=pattern??layer.LinePattern, Width=width??layer.LineWidth,
            Locked=p.Locked??layer.Locked, Transparency=p.Transparency??layer.Transparency,
            Current=p.MakeCurrent?layer:project.LayerList.Current};
        var undo=new LayerChange(project,layer);
        // a new layer is shown in the model views at once, as one made in the layer manager (in the same undo step)
        Atomic(()=>{undo.Apply(state);if(original==null)foreach(var view in frameAccessor()?.AllViews.OfType<ModelView>()??[])view.SetLayerVisibility(layer,true);});
        // This is reached only after Atomic returns, so a failed apply does not bump the revision.
        revision++;
        return [];
    }
    /// <summary>
    /// The layer is removed only if no model and no block definition in the symbol list uses it. It
    /// must also not be layer 0, locked, current or the only layer left.
    /// </summary>
    private IGeoObject[] DeleteLayer(DeleteLayerParameters p)
    {
        var layer=project.LayerList.Find(p.Name)??throw Invalid("Layer does not exist.");
        if(layer.IsZeroLayer||layer.Locked||project.LayerList.Current==layer||project.LayerList.Count<2)
            throw Invalid("Cannot delete layer 0, locked/current/last layer.");
        foreach(ModelTranslation model in project)if(model.IsAttributeUsed(layer))throw Invalid("Layer is used by drawing geometry.");
        if(project.SymbolList.Cast<IGeoObject>().Any(o=>o.IsAttributeUsed(layer)))throw Invalid("Layer is used by a block definition.");
        var state=LayerState.Capture(project,layer,true) with{Exists=false};var undo=new LayerChange(project,layer);
        Atomic(()=>undo.Apply(state));revision++;return [];
    }
    /// <summary>
    /// Writes a PNG of the model view or of the named layout. The path must be absolute and end in
    /// .png, its directory must exist, and an existing file is replaced only when Overwrite is set.
    /// </summary>
    private IGeoObject[] CaptureDrawing(DrawingCaptureParameters p)
    {
        if(!Path.IsPathFullyQualified(p.FilePath)||!string.Equals(Path.GetExtension(p.FilePath),".png",StringComparison.OrdinalIgnoreCase))
            throw Invalid("An absolute PNG output path is required.");
        if(p.Width<320||p.Width>4096||p.Height<240||p.Height>4096)
            throw Invalid("Preview dimensions must be 320..4096 by 240..4096.");
        var fullPath=Path.GetFullPath(p.FilePath);
        if(!Directory.Exists(Path.GetDirectoryName(fullPath)))throw Invalid("Output directory does not exist.");
        if(File.Exists(fullPath)&&!p.Overwrite)throw Invalid("Output exists; specify overwrite explicitly.");
        var frame=frameAccessor();
        using var bitmap=new Bitmap(p.Width,p.Height,System.Drawing.Imaging.PixelFormat.Format32bppArgb);
        // With no layout name, the active view is used if it shows this model, otherwise the first
        // model view of this model. With a layout name, exactly one layout view of that name is
        // expected.
        IView? target=p.LayoutName==null?frame.ActiveView is ModelView active&&ReferenceEquals(active.Model,model)
            ? active : frame.AllViews.OfType<ModelView>().FirstOrDefault(v=>ReferenceEquals(v.Model,model))??throw Invalid("Model view not found.")
            : frame.AllViews.OfType<LayoutView>().SingleOrDefault(v=>v.Layout.Name==p.LayoutName)??throw Invalid("Layout not found.");
        if(target is ModelView modelPreview)
        {
            // The value passed is the model extent divided by the pixel width, and never less than
            // 1e-6. For example, an extent of 2000 on 1000 pixels gives 2.
            var paint=frame.UIService.CreatePaintInterface(bitmap,Math.Max(1e-6,model.Extent.Size/p.Width));
            try{modelPreview.PaintModelPreview(paint,new Rectangle(0,0,p.Width,p.Height),1.1,0,Color.FromArgb(245,247,250),0,0,true,0,.25);paint.FinishPaint();}
            finally{paint.Dispose();}
            // Only the model preview is flipped vertically; the layout preview is used as painted.
            bitmap.RotateFlip(RotateFlipType.RotateNoneFlipY);
        }
        else ((LayoutView)target).PaintLayoutPreview(bitmap);
        // The image is first saved to a uniquely named temporary file in the target directory and
        // then moved onto the final path. The finally block removes the temporary file if saving
        // or moving fails.
        var temporaryPath=fullPath+"."+Guid.NewGuid().ToString("N")+".tmp";
        try{bitmap.Save(temporaryPath,System.Drawing.Imaging.ImageFormat.Png);File.Move(temporaryPath,fullPath,p.Overwrite);}
        finally{if(File.Exists(temporaryPath))File.Delete(temporaryPath);}
        return [];
    }
    /// <summary>
    /// Names not listed here fall through to AnimationOperation. An ArgumentException raised by any
    /// handler is passed on as Invalid with the same message.
    /// </summary>
    private IGeoObject[] CoverageOperation(OperationRequest r)
    {
        try
        {
            return r.Operation switch{
            "measure.highlight"=>HighlightContour(Parameters<ContourHighlightParameters>(r)),
            "layout.view"=>EditLayoutView(Parameters<LayoutViewEditParameters>(r)),
            "section.plane"=>SetSectionPlane(Parameters<SectionPlaneParameters>(r)),
            "styles.lineWidth"=>SetLineWidth(Parameters<LineWidthParameters>(r)),
            "styles.linePattern"=>SetLinePattern(Parameters<LinePatternParameters>(r)),
            "geometry.clothoid"=>SetClothoid(Parameters<ClothoidParameters>(r)),
            "geometry.clothoid.basic"=>CreateClothoidBasic(Parameters<ClothoidBasicParameters>(r)),
            "geometry.clothoid.stations"=>CreateClothoidStations(Parameters<ClothoidStationParameters>(r)),
            _=>AnimationOperation(r)};
        }catch(ArgumentException rejected){throw Invalid(rejected.Message);}
    }
    /// <summary>
    /// Checks a style name, which must be 1..128 characters with no control characters and must not
    /// be ByLayer or ByBlock (in any letter case). The callers only use it for the check and ignore
    /// the returned name.
    /// </summary>
    private static string DefinitionName(string name){
        if(string.IsNullOrWhiteSpace(name)||name.Length>128||name.Any(char.IsControl)||
            name.Equals("ByLayer",StringComparison.OrdinalIgnoreCase)||name.Equals("ByBlock",StringComparison.OrdinalIgnoreCase))
            throw Invalid("Provide a printable name (1..128 characters); ByLayer/ByBlock are reserved.");
        return name;
    }
    /// <summary>
    /// Perpendicular is called on normal and direction before the plane is built. The plane's first
    /// axis is the normalized direction and its second is the normalized normal ^ direction.
    /// </summary>
    private static Plane DefinedPlane(Point3 origin,Point3 normal,Point3 direction){
        var n=Vector(normal,true);var d=Vector(direction,true);Perpendicular(n,d);
        return new Plane(Point(origin),d.Normalized,n.Normalized^d.Normalized);
    }
    /// <summary>
    /// The old width, scale and current entry are read before the change, so the undo action can
    /// restore them. For a new entry the undo removes it instead.
    /// </summary>
    private IGeoObject[] SetLineWidth(LineWidthParameters p)
    {
        DefinitionName(p.Name);Number(p.Width,0,100);
        var scale=p.Scale switch{"layout"=>LineWidth.Scaling.LayoutScale,"world"=>LineWidth.Scaling.WorldScale,
            "device"=>LineWidth.Scaling.DeviceScale,_=>throw Invalid("Scale must be layout, world or device.")};
        var list=project.LineWidthList;var original=list.Find(p.Name);var item=original??new LineWidth(p.Name,p.Width);
        var previousCurrent=list.Current;var oldWidth=item.Width;var oldScale=item.Scale;
        ReversibleState(()=>{if(original==null)list.Add(item);item.Width=p.Width;item.Scale=scale;if(p.MakeCurrent)list.Current=item;},
            ()=>{list.Current=previousCurrent;if(original==null)list.Remove(item);else{item.Width=oldWidth;item.Scale=oldScale;}});
        return [];
    }
    private IGeoObject[] SetLinePattern(LinePatternParameters p)
    {
        DefinitionName(p.Name);
        // An empty array is allowed, and any other pattern needs stroke and gap lengths in pairs,
        // up to 128 values. Each value must lie between 1e-6 and 1e6.
        if(p.Pattern==null||p.Pattern.Length>128||p.Pattern.Length%2!=0)throw Invalid("Use an even number of stroke/gap lengths, or [] for continuous.");
        foreach(var length in p.Pattern)Number(length,1e-6,1e6);
        var scale=p.Scale switch{"layout"=>LinePattern.Scaling.LayoutScale,"world"=>LinePattern.Scaling.WorldScale,
            "device"=>LinePattern.Scaling.DeviceScale,_=>throw Invalid("Scale must be layout, world or device.")};
        var list=project.LinePatternList;var original=list.Find(p.Name);var item=original??new LinePattern(p.Name,p.Pattern);
        // Both arrays are cloned, so the stored pattern shares no array with the request and undo
        // gets back the earlier values.
        var previousCurrent=list.Current;var oldPattern=(double[])item.Pattern.Clone();var oldScale=item.Scale;
        ReversibleState(()=>{if(original==null)list.Add(item);item.Pattern=(double[])p.Pattern.Clone();item.Scale=scale;if(p.MakeCurrent)list.Current=item;},
            ()=>{list.Current=previousCurrent;if(original==null)list.Remove(item);else{item.Pattern=oldPattern;item.Scale=oldScale;}});
        return [];
    }
    /// <summary>
    /// The curve is built and checked before any entity is looked up. Without EntityId it is
    /// inserted as a new object; with one, its geometry replaces that of an existing editable
    /// clothoid.
    /// </summary>
    private IGeoObject[] SetClothoid(ClothoidParameters p)
    {
        var first=Point(p.First);var direction=Vector(p.Direction,true);var plane=DefinedPlane(p.First,p.Normal,p.Direction);
        Number(p.Parameter,1e-6,1e9);Number(p.StartLength,0,1e9);Number(p.EndLength,0,1e9);
        // Lengths that differ by less than 1e-6 count as equal and are rejected.
        if(Math.Abs(p.EndLength-p.StartLength)<1e-6)throw Invalid("Start and end lengths must differ.");
        var curve=ClothoidConstruction.Create(plane,first,first+direction,p.Parameter,p.StartLength,p.EndLength,p.Clockwise,p.ChordDirection);
        if(p.EntityId==null)return InsertPrepared(curve);
        var objects=ResolveEntities([p.EntityId],1);
        if(objects[0] is not Clothoid target)throw Invalid("Choose a clothoid.");
        RequireEditable(objects);
        Atomic(() => ((IGeoObjectImpl)target).CopyGeometry(curve));
        return [target];
    }
    /// <summary>
    /// Inserts 1..2000 objects in one step. Each item gets the project defaults and is validated
    /// before any is added, so a single bad item means none are inserted.
    /// </summary>
    private IGeoObject[] InsertPreparedMany(IGeoObject[] items)
    {
        if(items.Length<1||items.Length>2000)throw Invalid("Expected 1..2000 objects.");
        if(project.LayerList.Current?.Locked==true)throw new CadApiException("layer_locked","Current layer is locked.");
        foreach(var item in items){project.SetDefaults(item);ValidateGeometry(item);}
        Atomic(()=>AddObjects(items));
        return items;
    }
    private IGeoObject[] CreateClothoidBasic(ClothoidBasicParameters p)
    {
        var entry=Point(p.Entry);var vertex=Point(p.Intersection);var exit=Point(p.Exit);
        var plane=new Plane(vertex,Vector(p.Normal,true));
        // Entry and exit must lie within 1e-6 of the plane through the intersection point.
        if(Math.Abs(plane.Distance(entry))>1e-6||Math.Abs(plane.Distance(exit))>1e-6)throw Invalid("Tangent points must lie in the specified plane.");
        Number(p.Parameter,1e-6,1e9);Number(p.Radius,1e-6,1e9);
        return InsertPreparedMany(ClothoidConstruction.Basic(plane,entry,vertex,exit,p.Parameter,p.Radius).Cast<IGeoObject>().ToArray());
    }
    /// <summary>
    /// Start is limited to 0..clothoid length. With an interval, cross sections from
    /// ClothoidConstruction are inserted together; without one, a single station line is made,
    /// which is the only case that accepts Tangent.
    /// </summary>
    private IGeoObject[] CreateClothoidStations(ClothoidStationParameters p)
    {
        var source=ResolveEntities([p.EntityId],1);
        if(source[0] is not Clothoid clothoid)throw Invalid("Choose a clothoid.");
        Number(p.Start,0,clothoid.Length);Number(p.Left,0,1e9);Number(p.Right,0,1e9);
        var normal=Vector(p.Normal,true);
        if(p.Interval is {} interval)
        {
            if(p.Tangent)throw Invalid("Tangent is supported only for a single station.");
            Number(interval,1e-6,1e9);
            return InsertPreparedMany(ClothoidConstruction.CrossSections(clothoid,p.Start,interval,p.Left,p.Right,normal).Cast<IGeoObject>().ToArray());
        }
        return InsertPrepared(ClothoidConstruction.StationLine(clothoid,p.Start,p.Left,p.Right,p.Tangent,normal));
    }
}

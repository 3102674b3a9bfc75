/*
 * Computes, per model, a substitute display for curves, hatches and block references that lie
 * under the outline of a block reference drawn later in the model whose overlap mode is not None.
 * The overlapped pieces are dropped or redrawn in a dashed hidden-line style. A State kept for
 * each Model tracks objects through the model's add and remove events, and Changed and
 * OrderChanged mark it dirty. Prepare rebuilds the cached results only when something changed.
 * Get, ForOutput and PaintCurve then read those cached results, so they return nothing new until
 * Prepare has run.
 */
using System; using System.Collections.Generic; using System.Linq; using System.Runtime.CompilerServices;
namespace RalveLin
{
	internal static class BlockOverlapDisplay
	{
		/// <summary>
		/// Same list as DefaultExcludedPatterns without the trailing HIDDEN entry.
		/// </summary>
		internal const string PreviousDefaultExcludedPatterns = "CENTER*;CENTRE*;*中心*;*一点鎖線*;*1点鎖線*";
		/// <summary>
		/// Fallback for the BlockOverlap.ExcludedLinePatterns setting: wildcard patterns matched
		/// case-insensitively against resolved line pattern names; matching curves neither shape an
		/// outline nor get clipped.
		/// </summary>
		internal const string DefaultExcludedPatterns = "CENTER*;CENTRE*;*中心*;*一点鎖線*;*1点鎖線*;HIDDEN";
		/// <summary>
		/// Keyed weakly, so a State lives only as long as its Model and does not keep the model
		/// alive.
		/// </summary>
		static readonly ConditionalWeakTable<Model,State> states=new ConditionalWeakTable<Model,State>();
		/// <summary>
		/// An empty dash array, given to display clones whose line pattern resolves to nothing so
		/// they still draw.
		/// </summary>
		static readonly Attribute.LinePattern continuousPattern=new Attribute.LinePattern("Continuous",Array.Empty<double>());
		/// <summary>
		/// The first call creates the State, which seeds its entries from the model and subscribes
		/// to its events. The returned revision rises whenever results are rebuilt or cleared; a
		/// null model yields 0.
		/// </summary>
		internal static long Prepare(Model model,IEnumerable<Attribute.Layer> visibleLayers=null){ if(model==null) return 0; return states.GetValue(model,m=>new State(m)).Prepare(visibleLayers); }
		/// <summary>
		/// Returns null for objects not owned by a Model, for models never prepared, and for
		/// objects without a computed result.
		/// </summary>
		internal static GeoObject.Block Get(GeoObject.IGeoObject reference) { return reference.Owner is Model model && states.TryGetValue(model,out State state) ? state.Get(reference) : null; }
		/// <summary>
		/// Only block references, curves and hatches can affect or receive overlap results, so
		/// other changes are ignored.
		/// </summary>
		internal static void Changed(Model model,GeoObject.IGeoObject obj){ if(obj is GeoObject.BlockRef || obj is GeoObject.ICurve || obj is GeoObject.Hatch) { if(states.TryGetValue(model,out State state)) state.Changed(obj); } }
		internal static void OrderChanged(Model model){ if(states.TryGetValue(model,out State state)) state.OrderChanged(); }
		/// <summary>
		/// Curves with a result are flattened into the result's children; references and hatches
		/// are replaced by their whole result block; everything else passes through unchanged.
		/// </summary>
		internal static GeoObject.GeoObjectList ForOutput(Model model,IEnumerable<Attribute.Layer> visibleLayers=null)
		{
			Prepare(model,visibleLayers); var list=new GeoObject.GeoObjectList();
			foreach(GeoObject.IGeoObject obj in model){ var block=Get(obj); if(obj is GeoObject.ICurve && block!=null) list.AddRange(block.Children); else list.Add(block ?? obj); }
			return list;
		}
		/// <summary>
		/// Non-curves are painted as they are, because their substitutes are emitted through
		/// ForOutput instead.
		/// </summary>
		internal static void PaintCurve(GeoObject.IGeoObject obj,IPaintTo3D paint){ var drawn=obj is GeoObject.ICurve ? Get(obj) ?? obj : obj; drawn.PaintTo3D(paint); }
		/// <summary>
		/// Solid hatches and hatches without a style count as fills, not patterns, and are never
		/// clipped.
		/// </summary>
		static bool IsPatternHatch(GeoObject.IGeoObject obj)=>obj is GeoObject.Hatch hatch ? hatch.HatchStyle!=null && !(hatch.HatchStyle is Attribute.HatchStyleSolid) : false;
		/// <summary>
		/// The object's own Exclude/Include treatment wins; otherwise its line pattern is resolved,
		/// possibly through its layer, and a missing name becomes "".
		/// </summary>
		static bool IsExcludedCurve(GeoObject.IGeoObject obj,string[] excludedPatterns)
		{
			if(obj is GeoObject.IGeoObjectImpl withTreatment)
			{
				if(withTreatment.BlockOverlapTreatment==GeoObject.BlockOverlapLineMode.Exclude) return true;
				if(withTreatment.BlockOverlapTreatment==GeoObject.BlockOverlapLineMode.Include) return false;
			}
			if(!(obj is Attribute.ILinePattern resolvedObject)) return false;
			string name=Attribute.LayerAttributeResolver.ResolveLinePattern(obj,resolvedObject.LinePattern)?.Name ?? "";
			return excludedPatterns.Any(pattern=>MatchesPattern(name,pattern));
		}
		/// <summary>
		/// Wildcard match with single-star backtracking: on a mismatch, the last '*' absorbs one
		/// more name character. Example: "CENTER2" against "CENTER*" matches six letters, then the
		/// star takes '2', giving true; "HIDDEN2" against "HIDDEN" has no star to fall back on,
		/// giving false.
		/// </summary>
		static bool MatchesPattern(string name,string pattern)
		{
			// star is the index of the latest '*'; resume is the name position up to which that
			// star currently reaches.
			int n=0,p=0,star=-1,resume=0;
			while(n<name.Length)
			{
				if(p<pattern.Length && char.ToUpperInvariant(pattern[p])==char.ToUpperInvariant(name[n])) { n++; p++; }
				else if(p<pattern.Length && pattern[p]=='*') { star=p++; resume=n; }
				else if(star>=0) { p=star+1; n=++resume; }
				else return false;
			}
			while(p<pattern.Length && pattern[p]=='*') p++;
			// Trailing stars have been skipped, so an empty name matches only an all-star pattern.
			return p==pattern.Length;
		}
		/// <summary>
		/// Builds the filled 2D region a block covers in the common plane of its visible,
		/// non-excluded curves. It returns null for blocks with solids, shells or faces, with no
		/// usable curves, with non-coplanar curves, or when cracking throws.
		/// </summary>
		static Shapes.CompoundShape CreateOutline(GeoObject.Block source,Func<GeoObject.IGeoObject,bool> visible,Func<GeoObject.IGeoObject,bool> excluded,out Plane plane)
		{
			plane=Plane.XYPlane; if(source.Children.Any(obj=>obj is GeoObject.Solid || obj is GeoObject.Shell || obj is GeoObject.Face)) return null;
			var curves=new GeoObject.GeoObjectList(); foreach(GeoObject.IGeoObject obj in source.Children) if(obj is GeoObject.ICurve && visible(obj) && !excluded(obj)) curves.Add(obj);
			if(curves.Count==0 || !GeoObject.Curves.GetCommonPlane(curves.Cast<GeoObject.ICurve>().ToList(),out plane)) return null;
			// Rebuilding each simple shape from its outline alone drops the holes, so the outline
			// covers the whole hull.
			try { var graph=Shapes.CurveGraph.CrackCurves(curves,plane,Precision.eps*10,true); var shape=graph.CreateCompoundShape(false,GeoPoint2D.Origin,Actions.ConstrHatchInside.HatchMode.hull,false);
				return shape==null ? null : new Shapes.CompoundShape(shape.SimpleShapes.Select(s=>new Shapes.SimpleShape(s.Outline)).ToArray()); }
			catch(Exception ex) when(!(ex is OutOfMemoryException)){ return null; }
		}
		/// <summary>
		/// Clones keep their curves visible even when the source has no colour or a line pattern
		/// that does not resolve.
		/// </summary>
		static void SetDisplayDefaults(GeoObject.IGeoObject geometry)
		{
			if(!(geometry is GeoObject.ICurve)) return;
			if(geometry is Attribute.IColorDef color && color.ColorDef==null) color.ColorDef=Attribute.ColorDef.CDfromLayer;
			if(geometry is Attribute.ILinePattern pattern && Attribute.LayerAttributeResolver.ResolveLinePattern(geometry,pattern.LinePattern)==null) pattern.LinePattern=continuousPattern;
		}
		static GeoObject.IGeoObject CloneForDisplay(GeoObject.IGeoObject obj){ var clone=obj.Clone(); SetDisplayDefaults(clone); return clone; }
		/// <summary>
		/// Returns null when no child was altered, so the caller keeps the original drawing. The
		/// above list must be sorted topmost first, because the first overlap assigned to a curve
		/// piece is never overwritten. Pattern hatches inside the block are clipped by recursion.
		/// </summary>
		static GeoObject.Block ClipBlock(GeoObject.Block source,List<Entry> above,System.Drawing.Color color,double width,Func<GeoObject.IGeoObject,bool> excluded)
		{
			if(source is GeoObject.Hatch sourceHatch)
			{
				if(!IsPatternHatch(sourceHatch) || excluded(sourceHatch)) return null;
				sourceHatch.ConditionalRecalc();
			}
			if(!source.Children.Any(obj=>(obj is GeoObject.ICurve || IsPatternHatch(obj)) && !excluded(obj))) return null;
			// These styles are created on every call from the current colour and width setting;
			// the dash array is 1 on, 0.5 off.
			var result=GeoObject.Block.ConstructInternal(); var hiddenPattern=new Attribute.LinePattern("Block overlap hidden",new[]{1.0,.5}); var hiddenColor=new Attribute.ColorDef("Block overlap hidden",color); var hiddenWidth=new Attribute.LineWidth("Block overlap hidden",width); bool changed=false;
			foreach(GeoObject.IGeoObject child in source.Children)
			{
				if(IsPatternHatch(child) && !excluded(child)) { var hatchResult=ClipBlock((GeoObject.Hatch)child,above,color,width,excluded); changed|=hatchResult!=null; result.Add(hatchResult ?? CloneForDisplay(child)); continue; }
				if(!(child is GeoObject.ICurve curve) || excluded(child)) { result.Add(CloneForDisplay(child)); continue; }
				try
				{
					// Parts split [0,1] of the curve's parameter range, each tagged with the mode
					// of the reference covering it.
					var parts=new List<Interval>{new Interval(0,1,GeoObject.BlockOverlapMode.None)};
					foreach(Entry above1 in above)
					{
						// Only outlines in a plane containing the curve can clip it.
						if(!curve.IsInPlane(above1.Plane)) continue;
						var projected=curve.GetProjectedCurve(above1.Plane); if(projected==null) continue;
						foreach(Shapes.SimpleShape shape in above1.Shape.SimpleShapes)
						{
							// The returned values are read as start/end pairs of positions on the
							// projected curve; an odd trailing value is ignored.
							var overlap=shape.Clip(projected,true);
							for(int i=0;i+1<overlap.Length;i+=2)
							{
								// Zero-length and reversed spans are skipped after mapping.
								double start=ToCurveParameter(curve,projected,above1.Plane,overlap[i]),end=ToCurveParameter(curve,projected,above1.Plane,overlap[i+1]); if(end-start<=1e-10) continue;
								var next=new List<Interval>();
								foreach(Interval part in parts)
								{
									// Example: [0,1] None with an overlap of 0.2–0.5 by a Hide
									// reference gives [0,.2] None, [.2,.5] Hide, [.5,1] None. A
									// later 0.4–0.7 HiddenLines overlap then only splits [.5,1],
									// because assigned parts are kept.
									if(part.Mode!=GeoObject.BlockOverlapMode.None || end<=part.Start || start>=part.End) next.Add(part);
									else {
										double s=Math.Max(part.Start,start),e=Math.Min(part.End,end);
										if(s>part.Start) next.Add(new Interval(part.Start,s,GeoObject.BlockOverlapMode.None));
										next.Add(new Interval(s,e,((GeoObject.BlockRef)above1.Reference).OverlapMode));
										if(e<part.End) next.Add(new Interval(e,part.End,GeoObject.BlockOverlapMode.None));
									}
								}
								parts=next;
							}
						}
					}
					bool childChanged=parts.Any(p=>p.Mode!=GeoObject.BlockOverlapMode.None); changed|=childChanged;
					if(!childChanged){ result.Add(CloneForDisplay(child)); continue; }
					var display=new GeoObject.GeoObjectList();
					foreach(Interval part in parts)
					{
						// Hidden parts and slivers of 1e-10 or less produce no geometry.
						if(part.Mode==GeoObject.BlockOverlapMode.Hide || part.End-part.Start<=1e-10) continue;
						// Trimming is skipped for the full range, so an untouched-span piece stays
						// an exact clone.
						var clipped=curve.Clone(); if(part.Start>0 || part.End<1) clipped.Trim(part.Start,part.End);
						// Attributes are copied before the hidden style so that the style
						// overrides them.
						var c=(GeoObject.IGeoObject)clipped; c.CopyAttributes(child); SetDisplayDefaults(c);
						if(part.Mode==GeoObject.BlockOverlapMode.HiddenLines) { if(c is Attribute.IColorDef d) d.ColorDef=hiddenColor; if(c is Attribute.ILineWidth lw) lw.LineWidth=hiddenWidth; if(c is Attribute.ILinePattern lp) lp.LinePattern=hiddenPattern; }
						display.Add(c);
					}
					// The pieces take the original child's place inside the result.
					result.Add(display);
				}
				catch(Exception ex) when(!(ex is OutOfMemoryException)) { result.Add(CloneForDisplay(child)); }
			}
			if(!changed) return null; var resultHatch=source as GeoObject.Hatch;
			// A hatch source yields a hatch snapshot built from the clipped children; Prepare
			// relies on this to leave a hatch result's layer untouched.
			return resultHatch==null ? result : resultHatch.CreateOverlapSnapshot(result.Clear());
		}
		/// <summary>
		/// Positions within 1e-10 of an end snap to 0 or 1; others go through the 3D point and are
		/// clamped into [0,1].
		/// </summary>
		static double ToCurveParameter(GeoObject.ICurve curve,Curve2D.ICurve2D projected,Plane plane,double value)
		{ if(value<=1e-10) return 0; if(value>=1-1e-10) return 1; return Math.Max(0,Math.Min(1,curve.PositionOf(plane.ToGlobal(projected.PointAt(value))))); }
		/// <summary>
		/// Cache record for one tracked object. It is stored in a quadtree by its XY bounds, and
		/// its Generation is compared with the recorded shape, result and bounds generations to
		/// decide what to recompute.
		/// </summary>
		sealed class Entry : IQuadTreeInsertable {
			internal GeoObject.IGeoObject Reference; internal int Order,ShapeGeneration,ResultGeneration,BoundsGeneration; internal GeoObject.Block Source,Result; internal BoundingRect Bounds; internal Plane Plane; internal Shapes.CompoundShape Shape; internal int ResultStyle; public BoundingRect GetExtent()=>Bounds; public bool HitTest(ref BoundingRect rect,bool includeControlPoints)=>!BoundingRect.Disjoint(Bounds,rect); public object ReferencedObject=>this;
			/// <summary>
			/// Source is the reference's overlap source, the hatch itself, or a one-child block
			/// holding a clone of a plain curve. It stays until Changed clears it.
			/// </summary>
			internal void Load(){ if(Source!=null) return; if(Reference is GeoObject.BlockRef reference) Source=reference.OverlapSource; else if(Reference is GeoObject.Hatch hatch) Source=hatch; else { Source=GeoObject.Block.ConstructInternal(); Source.Add(Reference.Clone()); } LoadBounds(); }
			/// <summary>
			/// Hatches use their hatch extent. Degenerate widths or heights are inflated by eps so
			/// thin lines still intersect in the quadtree and the disjoint checks.
			/// </summary>
			internal void LoadBounds(){ if(BoundsGeneration==Generation) return; BoundingCube cube=Reference is GeoObject.Hatch hatch2 ? hatch2.GetExtent(Precision.eps) : Reference.GetBoundingCube(); if(cube.IsEmpty){ Bounds=BoundingRect.EmptyBoundingRect; BoundsGeneration=Generation; return; } Bounds=new BoundingRect(cube.Xmin,cube.Ymin,cube.Xmax,cube.Ymax); if(Bounds.Width<Precision.eps) Bounds.Inflate(Precision.eps,0); if(Bounds.Height<Precision.eps) Bounds.Inflate(0,Precision.eps); BoundsGeneration=Generation; }
			/// <summary>
			/// Starting at 1 means a recorded generation of 0 always forces a recompute.
			/// Dependencies hold each covering entry with its generation at the last clip.
			/// </summary>
			internal int Generation=1; internal List<(Entry,int)> Dependencies=new List<(Entry,int)>();
		}
		sealed class State
		{
			/// <summary>
			/// active holds references whose mode is not None. A null visible means all layers.
			/// Curves and hatches are tracked only once curvesTracked is set. styleVersion rises
			/// when the colour or width changes.
			/// </summary>
			readonly Model model; readonly Dictionary<GeoObject.IGeoObject,Entry> entries=new Dictionary<GeoObject.IGeoObject,Entry>(); readonly HashSet<GeoObject.BlockRef> active=new HashSet<GeoObject.BlockRef>(); HashSet<Attribute.Layer> visible=null; bool dirty=true,orderDirty=true,curvesTracked=false; int styleVersion=0; System.Drawing.Color hiddenColor; double hiddenWidth=double.NaN; string excludedPatternText; string[] excludedPatterns=Array.Empty<string>(); long revision;
			internal State(Model model){ this.model=model; foreach(GeoObject.IGeoObject obj in model) Added(obj); model.GeoObjectAddedEvent+=Added; model.GeoObjectRemovedEvent+=Removed; model.GeoObjectsAddedEvent+=objects=>{ foreach(GeoObject.IGeoObject obj in objects) Added(obj); }; model.GeoObjectsRemovedEvent+=objects=>{ foreach(GeoObject.IGeoObject obj in objects) Removed(obj); }; }
			/// <summary>
			/// Before any reference is active, only block references get entries.
			/// </summary>
			void Added(GeoObject.IGeoObject obj)
			{ if(!(obj is GeoObject.BlockRef) && (!curvesTracked || !(obj is GeoObject.ICurve) && !(obj is GeoObject.Hatch))) return; if(entries.ContainsKey(obj)) return; entries.Add(obj,new Entry{Reference=obj}); if(obj is GeoObject.BlockRef reference && reference.OverlapMode!=GeoObject.BlockOverlapMode.None) active.Add(reference); OrderChanged(); }
			void Removed(GeoObject.IGeoObject obj){ if(!entries.Remove(obj)) return; var wasActive=obj is GeoObject.BlockRef reference && active.Remove(reference); OrderChanged(); if(wasActive) model.InvalidateBlockOverlapDisplay(); }
			/// <summary>
			/// Clears all cached data of the entry. The display is invalidated if the reference was
			/// active or any reference still is.
			/// </summary>
			internal void Changed(GeoObject.IGeoObject obj){ if(!entries.TryGetValue(obj,out Entry entry)) return; entry.Generation++; entry.Source=null; entry.Shape=null; entry.Result=null; var wasActive=false; if(obj is GeoObject.BlockRef reference){ wasActive=active.Contains(reference); if(reference.OverlapMode==GeoObject.BlockOverlapMode.None) active.Remove(reference); else active.Add(reference); } dirty=true; if(wasActive || active.Count>0) model.InvalidateBlockOverlapDisplay(); }
			internal void OrderChanged(){ orderDirty=dirty=true; if(active.Count>0) model.InvalidateBlockOverlapDisplay(); }
			internal GeoObject.Block Get(GeoObject.IGeoObject obj)=>entries.TryGetValue(obj,out Entry entry)?entry.Result:null;
			/// <summary>
			/// Objects without a layer count as visible under any layer filter.
			/// </summary>
			bool IsVisible(GeoObject.IGeoObject obj)=>obj.IsVisible && (visible==null || obj.Layer==null || visible.Contains(obj.Layer));
			bool IsExcluded(GeoObject.IGeoObject obj)=>IsExcludedCurve(obj,excludedPatterns);
			internal long Prepare(IEnumerable<Attribute.Layer> layers)
			{
				// With nothing active, every result is dropped once; revision rises only if some
				// result actually existed.
				if(active.Count==0)
				{
					if(dirty)
					{
						bool cleared=false;foreach(Entry entry in entries.Values){cleared|=entry.Result!=null;entry.Result=null;entry.Source=null;entry.Shape=null;entry.ShapeGeneration=0;entry.Dependencies.Clear();}dirty=false;
						if(cleared){revision++;model.InvalidateBlockOverlapDisplay();}
					}
					return revision;
				}
				// The first pass with an active reference starts tracking curves and hatches as
				// well.
				if(!curvesTracked) { curvesTracked=true; foreach(GeoObject.IGeoObject obj in model) if(obj is GeoObject.ICurve || obj is GeoObject.Hatch) Added(obj); }
				// A change in the layer filter changes which curves form outlines, so shape and
				// result caches are reset.
				if((layers==null)!=(visible==null) || (layers!=null && !visible.SetEquals(layers))) { visible=layers==null?null:new HashSet<Attribute.Layer>(layers); foreach(Entry entry in entries.Values){ entry.ShapeGeneration=0; entry.ResultGeneration=0; } dirty=true; }
				string patternText=Settings.GlobalSettings.GetStringValue("BlockOverlap.ExcludedLinePatterns",DefaultExcludedPatterns);
				if(excludedPatternText!=patternText)
				{
					excludedPatternText=patternText;
					// Full-width and ideographic separators are accepted too; "CENTER*; HIDDEN"
					// becomes ["CENTER*","HIDDEN"].
					excludedPatterns=(patternText??"").Split(new[]{';','；',',','，','、','\r','\n'},StringSplitOptions.RemoveEmptyEntries).Select(s=>s.Trim()).Where(s=>s.Length>0).ToArray();
					foreach(Entry entry in entries.Values){ entry.ShapeGeneration=0; entry.ResultGeneration=0; }
					dirty=true;
				}
				object setting=Settings.GlobalSettings.GetValue("BlockOverlap.Color"); System.Drawing.Color color=setting is ColorSetting color2 ? color2.Color : setting is System.Drawing.Color color3 ? color3 : System.Drawing.Color.Gray;
				double width=Settings.GlobalSettings.GetDoubleValue("BlockOverlap.LineWidth",.18);
				// A non-finite or negative width falls back to 0.18.
				if(!double.IsFinite(width) || width<0) width=.18;
				if(hiddenColor!=color || hiddenWidth!=width) { hiddenColor=color; hiddenWidth=width; styleVersion++; dirty=true; }
				// During a continuous change, dirty stays set so a later call does the rebuild.
				if(!dirty || model.BlockOverlapContinuousChange) return revision;
				// Order is the position in model enumeration, counted over all objects, so later
				// objects draw on top.
				if(orderDirty) { int order=0; foreach(GeoObject.IGeoObject obj in model) { if(entries.TryGetValue(obj,out Entry entry)) entry.Order=order; order++; } orderDirty=false; }
				// Only visible active references with a usable outline enter the tree; outlines
				// are rebuilt only after their entry changed.
				var tree=new QuadTree(); foreach(GeoObject.BlockRef reference in active) { Entry entry=entries[reference]; if(!IsVisible(reference)) continue; entry.Load(); if(entry.ShapeGeneration!=entry.Generation) { entry.Shape=CreateOutline(entry.Source,IsVisible,IsExcluded,out entry.Plane); entry.ShapeGeneration=entry.Generation; } if(entry.Shape!=null) tree.AddObject(entry); }
				foreach(Entry entry in entries.Values)
				{
					// Invisible objects, IsIxviToDraftLine objects, solid hatches and
					// empty-bounded entries get no result.
					if(!IsVisible(entry.Reference) || Model.IsIxviToDraftLine(entry.Reference) || entry.Reference is GeoObject.Hatch && !IsPatternHatch(entry.Reference)){entry.Result=null;continue;} entry.LoadBounds(); if(entry.Bounds.IsEmpty()) { entry.Result=null; continue; }
					// Hatches are clipped by every overlapping active reference; other entries
					// only by those drawn later, which also excludes a reference itself.
					var above=new List<Entry>(); foreach(Entry candidate in tree.GetObjectsFromRect(entry.Bounds)) if((entry.Reference is GeoObject.Hatch || candidate.Order>entry.Order) && !BoundingRect.Disjoint(entry.Bounds,candidate.Bounds)) above.Add(candidate);
					above.Sort((a,b)=>b.Order.CompareTo(a.Order));
					bool same=entry.ResultGeneration==entry.Generation && entry.ResultStyle==styleVersion && entry.Dependencies.Count==above.Count;
					// A cached result is reused only if every covering entry is the same, in the
					// same order and at the same generation.
					for(int i=0;same && i<above.Count;i++) same=ReferenceEquals(entry.Dependencies[i].Item1,above[i]) && entry.Dependencies[i].Item2==above[i].Generation;
					// A non-hatch result takes the reference's layer so layer visibility still
					// applies to it.
					if(!same) { if(above.Count!=0) entry.Load(); entry.Result=above.Count==0?null:ClipBlock(entry.Source,above,hiddenColor,hiddenWidth,IsExcluded); if(entry.Result!=null && !(entry.Result is GeoObject.Hatch)) entry.Result.Layer=entry.Reference.Layer; entry.Dependencies=above.Select(e=>(e,e.Generation)).ToList(); entry.ResultGeneration=entry.Generation; entry.ResultStyle=styleVersion; }
				}
				dirty=false; revision++; model.InvalidateBlockOverlapDisplay();
				return revision;
			}
		}
		/// <summary>
		/// A parameter span within [0,1] of a curve, tagged with the overlap mode that covers it.
		/// </summary>
		readonly struct Interval {
			internal readonly double Start,End; internal readonly GeoObject.BlockOverlapMode Mode;
			internal Interval(double start,double end,GeoObject.BlockOverlapMode mode){Start=start;End=end;Mode=mode;}
		}
	}
}

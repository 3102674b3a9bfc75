/*
 * Adds, removes and checks corner reliefs on sheet-metal bends, rips flat sheets along base edges
 * and trims meeting flanges for butt corners. The public commands load a prepared part from the
 * solid, require a folded or a non-folded state, edit the bend records, then rebuild the solid and
 * store it through SheetMetalBending. Reliefs set through SetRelief keep at most one record per
 * bend end. ApplyBaseReliefs and PieceWithReliefs later use these records, subtracting 2D cutters
 * from a planar face's outline and extruding the result again. A selected elliptic edge is mapped
 * to a bend end by comparing its midpoint with the current span limits along the bend axis.
 */
namespace RalveLin.SheetMetal;

using System.Text.Json;
using System.Runtime.Serialization.Json;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

/// <summary>Sheet metal cut command logic.</summary>
    public static class SheetMetalCuts
    {
        /// <summary>
        /// Does nothing when the rules ask for no relief. Otherwise it tests the start (Origin) and
        /// the end (Origin+Axis) of the bend separately, and sets a clearing relief sized by the
        /// rules when the flange edge passes through that point, or when another outline edge of
        /// the support face leaves the point toward +U.
        /// </summary>
        internal static void AddFlangeReliefs(SheetMetalBend bend, Face support, Edge flangeEdge, SheetMetalRules rules)
        {
            if (rules.ReliefType == SheetMetalCornerRelief.None) return;
            foreach (bool atEnd in new[] { false, true })
            {
                GeoPoint p = atEnd ? bend.Origin + bend.Axis : bend.Origin;
                bool sideEdge = InsideStraightEdge(flangeEdge, p, bend.Axis) ||
                    support.OutlineEdges.Where(e => !ReferenceEquals(e,flangeEdge) && e.Curve3D != null).Any(e => {
                        ICurve c = e.Curve3D;
                        // Both branches test the direction pointing away from p: the start
                        // direction for a curve starting at p, and the negated end direction for
                        // one ending there.
                        if (c.StartPoint.Distance(p) < 1e-6) return c.StartDirection.Normalized * bend.U > 1e-7;
                        return c.EndPoint.Distance(p) < 1e-6 &&
                            -c.EndDirection.Normalized * bend.U > 1e-7; });
                if (sideEdge)
                    SetRelief(bend, atEnd, rules.ReliefWidth, rules.ReliefDepth,
                        rules.ReliefType == SheetMetalCornerRelief.Round, true);
            }
        }

        private static bool InsideStraightEdge(Edge edge, GeoPoint point, GeoVector axis)
        {
            // The line must be parallel to the axis in either sense, with a cosine within 1e-7 of
            // 1.
            if (edge.Curve3D is not Line line || Math.Abs(line.StartDirection.Normalized * axis.Normalized) < 0.9999999) return false;
            GeoVector dir = line.StartDirection.Normalized;
            // Projects the point onto the line. On a line of length 10, a point at 5 passes, while
            // the endpoints 0 and 10 fail the 1e-6 interior margin and are left to the endpoint
            // tests in the callers.
            double length = (point - line.StartPoint)*dir;
            return length > 1e-6 && length < line.Length-1e-6 &&
                point.Distance(line.StartPoint + length*dir) < 1e-6;
        }

        private static void SetRelief(SheetMetalBend bend, bool atEnd, double width, double depth, bool round, bool clearAdjacentSheet=false)
        {
            ValidateReliefSize(width, depth, round);
            // Width must stay below half the axis, so start and end reliefs cannot meet. With an
            // axis of 40, any width of 20 or more throws.
            if (width >= bend.Axis.Length / 2.0) throw SheetMetalOperations.Error("ReliefWidthLimit");
            if (depth >= bend.Length) throw SheetMetalOperations.Error("ReliefDepthLimit");
            // Setting a relief replaces any earlier relief on the same end, including a clearing
            // one.
            bend.Reliefs.RemoveAll(r => r.AtEnd == atEnd);
            bend.Reliefs.Add(new SheetMetalRelief {AtEnd=atEnd,Width=width,Depth=depth,Round=round,ClearAdjacentSheet=clearAdjacentSheet});
        }

        private static void ValidateReliefSize(double width, double depth, bool round)
        {
            if (!double.IsFinite(width) || !double.IsFinite(depth) || width <= 0 || depth <= 0)
                throw SheetMetalOperations.Error("ReliefSize");
            // A round relief uses an arc of radius width/2, so the depth must exceed it. A width
            // of 4 needs a depth greater than 2.
            if (round && depth <= width / 2.0) throw SheetMetalOperations.Error("RoundReliefDepth");
        }

        internal static Solid ApplyBaseReliefs(Solid body, SheetMetalBend bend)
            => bend.Reliefs.Count == 0 ? body : ApplyFlatEndReliefs(body, bend);

        /// <summary>
        /// Works in a plane at the bend origin with u along U and v along the axis. It finds the
        /// body face lying on that plane, subtracts one cutter per relief from the face's outline,
        /// then extrudes the single remaining region again. In moving mode, clearing reliefs are
        /// skipped and rectangles sit past the bend allowance, not behind the origin.
        /// </summary>
        private static Solid ApplyFlatEndReliefs(Solid body, SheetMetalBend bend, bool moving=false)
        {
            SheetMetalRelief[] reliefs = bend.Reliefs.Where(r => !moving || !r.ClearAdjacentSheet).ToArray();
            if (reliefs.Length == 0) return body;
            var support = new PlaneSurface(new Plane(bend.Origin, bend.U, bend.Axis.Normalized));
            Face face = body.Shells[0].Faces.FirstOrDefault(f => f.Surface is PlaneSurface &&
                support.SameGeometry(f.Domain, f.Surface, f.Domain, 1e-6, out _));
            FlatSheetInfo flat = SheetMetalOperations.RecognizeFlat(body, face);
            if (face == null) throw SheetMetalOperations.Error("UniformFlatOnly");
            // back maps support-plane (u,v) coordinates into the face's own parameter space, so
            // each cutter can be subtracted from face.Area.
            support.SameGeometry(face.Domain, face.Surface, face.Domain, 1e-6, out ModOp2D back);
            var outline = new CompoundShape(face.Area);
            foreach (SheetMetalRelief r in reliefs)
            {
                // The 1-unit overshoot carries the cut past the outline edge. With an axis of 50,
                // an end relief of width 3 spans v from 47 to 51.
                double v0 = r.AtEnd ? bend.Axis.Length-r.Width : -1;
                double v1 = r.AtEnd ? bend.Axis.Length+1 : r.Width;
                // In base mode the cut spans u from -Depth to 1. In moving mode it spans from
                // Allowance-1 to Allowance+Depth.
                double u0 = moving ? bend.Allowance-1 : -r.Depth;
                double u1 = moving ? bend.Allowance+r.Depth : 1;
                CompoundShape cutter = r.ClearAdjacentSheet ? AdjacentReliefCutter(bend, r) :
                    r.Round ? RoundReliefCutter(bend, r, moving) : new CompoundShape(new SimpleShape(Border.MakeRectangle(u0,u1,v0,v1)));
                outline = CompoundShape.Difference(outline, cutter.GetModified(back), 1e-8);
                // Fails if the cut splits the outline or removes all of it, since either case
                // leaves a count other than one.
                if (outline.SimpleShapes.Length != 1) throw SheetMetalOperations.Error("Disconnected");
            }
            Solid result=(Make3D.MakePrism(Face.MakeFace(face.Surface.Clone(),outline.SimpleShapes[0]),flat.Extrusion) as Solid)!;
            SheetMetalOperations.ValidateSolid(result);return result;
        }

        /// <summary>
        /// Builds a strip long enough to clear the folded flange. Its u extent is the larger of
        /// Allowance+Length and the folded height, plus the relief depth. For radius 1, thickness 1
        /// and a right angle, the folded height is 2·sin(π/2) = 2.
        /// </summary>
        private static CompoundShape AdjacentReliefCutter(SheetMetalBend bend, SheetMetalRelief relief)
        {
            double bendLength=bend.Radians,outerRadius=bend.Radius+bend.Thickness;
            double foldedHeight=outerRadius*Math.Sin(Math.Min(bendLength,Math.PI/2));
            if (bendLength < Math.PI/2)
            {
                // Below a right angle, the straight flange may add height beyond the arc. With
                // radius 1, thickness 1 and π/3, endDrop = 1 − 2·0.5 = 0, so foldedLength is 0 and
                // the height stays 2·sin(π/3) ≈ 1.732.
                double endDrop=bend.Radius-outerRadius*Math.Cos(bendLength);
                double foldedLength=Math.Min(bend.Length,Math.Max(0,-endDrop/Math.Sin(bendLength)));
                foldedHeight=Math.Max(foldedHeight,outerRadius*Math.Sin(bendLength)+foldedLength*Math.Cos(bendLength));
            }
            double depth=Math.Max(bend.Allowance+bend.Length,foldedHeight)+relief.Depth;
            CompoundShape cutter;
            if (!relief.Round)
                cutter=new CompoundShape(new SimpleShape(Border.MakeRectangle(-depth,relief.Depth,0,relief.Width)));
            else
            {
                // The semicircle of radius Width/2 is centred at (Depth−r, r). It runs from
                // (Depth−r, 0) through (Depth, r) to (Depth−r, Width), so its tip still reaches
                // Depth.
                double radius=relief.Width/2;
                var p0=new GeoPoint2D(-depth,0);var p1=new GeoPoint2D(relief.Depth-radius,0);
                var p2=new GeoPoint2D(relief.Depth-radius,relief.Width);var p3=new GeoPoint2D(-depth,relief.Width);
                var center=new GeoPoint2D(relief.Depth-radius,radius);
                cutter=new CompoundShape(new SimpleShape(new Border(new ICurve2D[]
                {
                    new Line2D(p0,p1),new Arc2D(center,radius,new Angle(-Math.PI/2),new SweepAngle(Math.PI)),
                    new Line2D(p2,p3),new Line2D(p3,p0)
                })));
            }
            // The shape is scaled first, then translated. u is mirrored. For the start, v is
            // mirrored to [−Width, 0]. For the end, v is shifted to [L, L+Width]. In both cases
            // the strip lies just beyond the bend's axis span.
            return cutter.GetModified(ModOp2D.Translate(0,relief.AtEnd ? bend.Axis.Length : 0)*
                ModOp2D.Scale(-1,relief.AtEnd ? 1 : -1));
        }

        /// <summary>
        /// Outlines a notch from u=−1 to Depth and from v=−1 to Width. Its inner corner at (Depth,
        /// Width) is rounded by a quarter arc of radius Width/2, running from (Depth, Width−r) to
        /// (Depth−r, Width).
        /// </summary>
        private static CompoundShape RoundReliefCutter(SheetMetalBend bend,SheetMetalRelief relief,bool moving)
        {
            double radius=relief.Width/2;
            var bb=new GeoPoint2D(-1,-1);var bc=new GeoPoint2D(relief.Depth,-1);var bd=new GeoPoint2D(relief.Depth,relief.Width-radius);
            var be=new GeoPoint2D(relief.Depth-radius,relief.Width);var bf=new GeoPoint2D(-1,relief.Width);
            var center=new GeoPoint2D(relief.Depth-radius,relief.Width-radius);
            var border=new Border(new ICurve2D[]{new Line2D(bb,bc),new Line2D(bc,bd),new Arc2D(center,radius,Angle.A0,new SweepAngle(Math.PI/2)),
                new Line2D(be,bf),new Line2D(bf,bb)});
            // In base mode, u is mirrored so the notch reaches back to −Depth. In moving mode it
            // is shifted by Allowance. End reliefs mirror v and shift it by the axis length, so
            // the rounded corner faces the bend's interior.
            ModOp2D cutter=ModOp2D.Translate(moving?bend.Allowance:0,relief.AtEnd?bend.Axis.Length:0)*
                ModOp2D.Scale(moving?1:-1,relief.AtEnd?-1:1);
            return new CompoundShape(new SimpleShape(border)).GetModified(cutter);
        }

        internal static Solid PieceWithReliefs(SheetMetalBend bend,bool flat,Solid? movingPanel=null)
        {
            // The flange is narrowed by the widest non-clearing relief at each end. With an axis
            // of 100, a start width of 5 and an end width of 3, the flange starts 5 along the axis
            // and is 92 long.
            double start=bend.Reliefs.Where(r=>!r.AtEnd&&!r.ClearAdjacentSheet).Select(r=>r.Width).DefaultIfEmpty(0).Max();
            double end=bend.Reliefs.Where(r=>r.AtEnd&&!r.ClearAdjacentSheet).Select(r=>r.Width).DefaultIfEmpty(0).Max();
            SheetMetalBend flange=new SheetMetalBend{Start=SheetMetalBend.Pack(bend.Origin+start*bend.Axis.Normalized),
                Along=SheetMetalBend.Pack((bend.Axis.Length-start-end)*bend.Axis.Normalized),Outward=bend.Outward,Normal=bend.Normal,
                Radius=bend.Radius,Thickness=bend.Thickness,Angle=bend.Angle,KFactor=bend.KFactor,Length=0};
            // The moving panel gets its reliefs in moving mode while still flat, and is folded
            // afterwards only for the folded result.
            Solid adjacent=ApplyFlatEndReliefs(movingPanel??bend.MovingPanel(),bend,true);
            if(!flat)adjacent.Modify(bend.FlatToFolded);
            Solid piece=Solid.Unite(flange.MakePiece(flat),adjacent);
            SheetMetalOperations.ValidateSolid(piece);return piece;
        }

        public static Solid Relief(Solid source,Edge[] edges,double width,double depth,bool round)
        {
            var part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
            if(edges==null||edges.Length==0)throw SheetMetalOperations.Error("BendEnd");
            ValidateReliefSize(width,depth,round);
            // UseParametricRegions may change the state, so the folded check comes after it.
            if (part.State == "Folded") SheetMetalDevelopedEditing.UseParametricRegions(part);
            if(part.State!="Folded")throw SheetMetalOperations.Error("RefoldFirst");
            // The stored folded geometry must match the source, or the edge lookups below would
            // refer to stale geometry.
            if(!SheetMetalBending.Same(source,SheetMetalBending.Read(part.LastGeometry)))throw SheetMetalOperations.Error("FoldedChanged");
            // Distinct makes several edges at the same bend end set that relief only once.
            var target=edges.Select(e=>ReliefEnd(source,part,e)).Distinct().ToArray();
            foreach(var (bend,end)in target){var selected=part.Bends[bend];SetRelief(selected,end,width,depth,round,HasAdjacentSheet(part,selected,end));}
            Solid result=SheetMetalBending.Build(part,false);SheetMetalBending.Store(result,source,part,false);return result;
        }

        private static bool HasAdjacentSheet(SheetMetalPart part,SheetMetalBend bend,bool atEnd)
        {
            // Bends that have their own moving flat geometry never get clearing reliefs.
            if(bend.MovingFlatGeometry!=null)return false;
            Solid support=SheetMetalBending.PanelGeometry(part,bend.ParentBend??-1);GeoPoint point=atEnd?bend.Origin+bend.Axis:bend.Origin;
            // Only planar faces of the parent panel parallel to the bend's N count. Their edges
            // pass the same through-point or leaving-toward-+U tests used by AddFlangeReliefs.
            return support.Shells[0].Faces.Where(f=>f.Surface is PlaneSurface&&Math.Abs(f.Surface.GetNormal(f.Domain.GetCenter()).Normalized*bend.N)>0.9999999)
                .SelectMany(f=>f.OutlineEdges).Any(edge=>{ICurve? c=edge.Curve3D;if(c==null)return false;
                if(InsideStraightEdge(edge,point,bend.Axis))return true;
                return c.StartPoint.Distance(point) < 1e-6 ? c.StartDirection.Normalized*bend.U>1e-7 :
                    c.EndPoint.Distance(point) < 1e-6 && -c.EndDirection.Normalized*bend.U>1e-7;});
        }

        /// <summary>
        /// The edge must be an ellipse on the source shell. Its midpoint is mapped back into the
        /// bend's unfolded frame and projected onto the axis. The result is compared with the
        /// current start (widest start relief, else TrimStart) and end (axis length minus the
        /// widest end relief, else minus TrimEnd). With an axis of 80 and an end relief of width 4,
        /// the end lies at 76.
        /// </summary>
        private static (int Bend,bool AtEnd)ReliefEnd(Solid source,SheetMetalPart part,Edge edge)
        {
            if(edge?.Curve3D is not Ellipse||!source.Shells[0].Edges.Contains(edge))throw SheetMetalOperations.Error("BendEnd");
            // FindBend throwing InvalidOperationException means the face belongs to no bend, so
            // the next adjacent face is tried.
            int bend=-1;foreach(Face f in edge.Faces){try{bend=SheetMetalBending.FindBend(source,f);break;}catch(InvalidOperationException){}}
            if(bend<0)throw SheetMetalOperations.Error("BendEnd");var candidate=part.Bends[bend];
            double v=(SheetMetalBending.ParentTransform(part,bend).GetInverse()*edge.Curve3D.PointAt(.5)-candidate.Origin)*candidate.Axis.Normalized;
            double start=candidate.Reliefs.Where(r=>!r.AtEnd&&!r.ClearAdjacentSheet).Select(r=>r.Width).DefaultIfEmpty(candidate.TrimStart).Max();
            double end=candidate.Axis.Length-candidate.Reliefs.Where(r=>r.AtEnd&&!r.ClearAdjacentSheet).Select(r=>r.Width).DefaultIfEmpty(candidate.TrimEnd).Max();
            if(Math.Abs(v-start)<1e-5)return(bend,false);if(Math.Abs(v-end)<1e-5)return(bend,true);
            throw SheetMetalOperations.Error("BendEnd");
        }

        public static Solid RemoveRelief(Solid source,Edge[] edges)
        {
            var part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
            if (part.State == "Folded") SheetMetalDevelopedEditing.UseParametricRegions(part);
            if(part.State!="Folded")throw SheetMetalOperations.Error("RefoldFirst");
            if(!SheetMetalBending.Same(source,SheetMetalBending.Read(part.LastGeometry)))throw SheetMetalOperations.Error("FoldedChanged");
            if(edges==null||edges.Length==0)throw SheetMetalOperations.Error("BendEnd");
            var target=edges.Select(e=>ReliefEnd(source,part,e)).Distinct().ToArray();
            // Removes both clearing and non-clearing reliefs at each selected end.
            foreach(var end in target)part.Bends[end.Bend].Reliefs.RemoveAll(r=>r.AtEnd==end.AtEnd);
            Solid result=SheetMetalBending.Build(part,false);SheetMetalBending.Store(result,source,part,false);return result;
        }

        public static Solid Rip(Solid source, Edge[] edges, double gap, int side)
        {
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.State == "Folded") SheetMetalDevelopedEditing.UseParametricRegions(part);
            // Rips run only when the part is not in the folded state.
            if (part.State == "Folded") throw SheetMetalOperations.Error("RipFlatOnly");
            FlatSheetInfo info = SheetMetalOperations.RecognizeFlat(source);
            var result = (Solid)source.Clone();
            var area = new CompoundShape(info.BaseFace.Area);
            if (edges == null || edges.Length == 0) throw SheetMetalOperations.Error("OneEdge");
            foreach (Edge edge in edges)
            {
                // Each edge must be a line whose start, midpoint and end all lie within 1e-7 of
                // the base face's outline.
                if (edge.Curve3D is not Line || !source.Shells[0].Edges.Contains(edge) ||
                    !new[] { 0d, .5, 1 }.All(t => info.BaseFace.OutlineEdges.Any(e => e.Curve3D.DistanceTo(edge.Curve3D.PointAt(t)) < 1e-7)))
                    throw SheetMetalOperations.Error("BaseEdgeOnly");
                var axis = (edge.Vertex2.Position - edge.Vertex1.Position).Normalized;
                var extrudeDir = -info.Extrusion.Normalized;
                var inward = (axis ^ extrudeDir).Normalized;
                var origin = edge.Vertex1.Position;
                // inward is flipped when a point 1e-5 beside the edge midpoint falls outside the
                // base area.
                if (!info.BaseFace.Area.Contains(info.BaseFace.Surface.PositionOf(origin + .5 * edge.Curve3D.Length * axis + 1e-5 * inward), false)) inward = -inward;
                // With gap 2, side 2 cuts u from −1 to 1 and side 1 cuts from −2 to 1e-5. Any
                // other side value cuts from −1e-5 to 2 on the inward side. In every case v runs
                // from −1 to length+1 to cover the whole edge.
                double uStart = side == 2 ? -gap / 2 : side == 1 ? -gap : -1e-5;
                double uEnd = side == 2 ? gap / 2 : side == 1 ? 1e-5 : gap;
                var range = new PlaneSurface(new Plane(origin, inward, axis));
                range.SameGeometry(info.BaseFace.Domain, info.BaseFace.Surface, info.BaseFace.Domain, 1e-6, out ModOp2D back);
                var cutter = new SimpleShape(Border.MakeRectangle(uStart, uEnd, -1, edge.Curve3D.Length + 1)).GetModified(back);
                area = CompoundShape.Difference(area, new CompoundShape(cutter), 1e-8);
                if (area.SimpleShapes.Length != 1) throw SheetMetalOperations.Error("Disconnected");
            }
            result = (Make3D.MakePrism(Face.MakeFace(info.BaseFace.Surface.Clone(), area.SimpleShapes[0]), info.Extrusion) as Solid)!;
            SheetMetalOperations.ValidateSolid(result);
            // The rip must remove more than 1e-8 of volume.
            if (source.Volume(0) - result.Volume(0) < 1e-8) throw SheetMetalOperations.Error("NoMaterialRemoved");
            result.CopyAttributes(source);
            SheetMetalOperations.RecognizeFlat(result);
            // A part with no bends drops its stored geometry and placement data, and is written
            // back as part data alone.
            if (part.Bends.Count == 0)
            {
                part.BaseGeometry = null; part.LastGeometry = null;
                result.UserData.RemoveUserData("CyneVia.SheetMetal.Placement.v1");
                result.UserData["CyneVia.SheetMetal.Part.v1"] = part.ToJson();
            }
            return result;
        }
        public static Solid Corner(Solid source, Face[] faces, double gap, int type)
        {
            // Type 1 is handled by SheetMetalCorners. Only type 0, the butt corner, is handled
            // here.
            if (type == 1) return SheetMetalCorners.Create(source,faces,gap);
            if (type != 0) throw SheetMetalOperations.Error("ButtOnly");
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.State == "Folded") SheetMetalDevelopedEditing.UseParametricRegions(part);
            if (part.State != "Folded" || faces?.Length != 2) throw SheetMetalOperations.Error("TwoFlanges");
            if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry))) throw SheetMetalOperations.Error("FoldedChanged");
            var selected = new List<SheetMetalBend>();
            foreach (Face face in faces)
            {
                GeoPoint p = face.Surface.PointAt(face.Domain.GetCenter());
                // A face matches a bend when it is planar and its centre, mapped into the bend's
                // panel frame, lies past the allowance within the flange length. The centre must
                // also lie within the axis span and on either sheet side (N offset 0 or
                // −Thickness).
                var match = part.Bends.FirstOrDefault(b=>{GeoPoint q=SheetMetalBending.PanelTransform(part,part.Bends.IndexOf(b)).GetInverse()*p;GeoVector v=q-b.Origin;
                    return face.Surface is PlaneSurface&&v*b.U>b.Allowance+1e-6&&v*b.U<b.Allowance+b.Length+1e-6&&
                        v*b.Axis.Normalized>-1e-6&&v*b.Axis.Normalized<b.Axis.Length+1e-6&&(Math.Abs(v*b.N)<1e-6||Math.Abs(v*b.N+b.Thickness)<1e-6);});
                if (match == null || selected.Contains(match)) throw SheetMetalOperations.Error("TwoFlanges"); selected.Add(match);
            }
            SheetMetalBend first = selected[0], second = selected[1];
            var pairs = new[]{(false,first.Origin),(true,first.Origin+first.Axis)};
            // Tries all four pairings of bend ends and trims the first pair whose ends coincide.
            // Each end is trimmed by half the gap, so a gap of 2 trims 1 from each flange.
            foreach (var a in pairs) foreach (var b in new[]{(false,second.Origin),(true,second.Origin+second.Axis)})
            {
                GeoPoint common = a.Item2;
                if (common.Distance(b.Item2) < 1e-6)
                {
                    // The gap must be positive and shorter than the shorter of the two bend axes.
                    if (gap <= 0 || gap >= Math.Min(first.Axis.Length, second.Axis.Length)) throw SheetMetalOperations.Error("ReliefSize");
                    if (a.Item1) first.TrimEnd = gap / 2; else first.TrimStart = gap / 2;
                    if (b.Item1) second.TrimEnd = gap / 2; else second.TrimStart = gap / 2;
                    var result = SheetMetalBending.Build(part, false); SheetMetalBending.Store(result, source, part, false); return result;
                }
            }
            throw SheetMetalOperations.Error("TwoFlanges");
        }
    }

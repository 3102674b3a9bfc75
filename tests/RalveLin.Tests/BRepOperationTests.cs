using System.Collections.Generic;
using RalveLin;
using RalveLin.GeoObject;

namespace RalveLin.Tests
{
    public class BRepOperationTests
    {
        private static Solid Box(double x, double y, double z, double size)
        {
            return Make3D.MakeBox(new GeoPoint(x, y, z), size * GeoVector.XAxis, size * GeoVector.YAxis, size * GeoVector.ZAxis);
        }

        private static void AssertOneClosedSolid(Solid[] result, double expectedVolume)
        {
            Assert.NotNull(result);
            Assert.Single(result);
            Assert.Single(result[0].Shells);
            Assert.Empty(result[0].Shells[0].OpenEdges);
            Assert.Equal(expectedVolume, result[0].Volume(1e-6), 3);
        }

        private static Solid[] Boolean(Solid first, Solid second, string operation)
        {
            switch (operation)
            {
                case "union":
                    Solid united = Solid.Unite(first, second);
                    return united == null ? null : new[] { united };
                case "difference": return Solid.Subtract(first, second);
                default: return Solid.Intersect(first, second);
            }
        }

        // two boxes of 10 overlapping in a 5 x 7 x 6 block (no faces in common)
        [Theory]
        [InlineData("union", 1790.0)]
        [InlineData("difference", 790.0)]
        [InlineData("intersection", 210.0)]
        public void BooleanOfOverlappingBoxesGivesOneClosedShell(string operation, double expectedVolume)
        {
            AssertOneClosedSolid(Boolean(Box(0, 0, 0, 10), Box(5, 3, 4, 10), operation), expectedVolume);
        }

        // a cylinder (radius 3, height 10) standing in the box's top face: its side is cut by the top face along a circle
        [Theory]
        [InlineData("union", 1000.0 + Math.PI * 9.0 * 5.0)]
        [InlineData("difference", 1000.0 - Math.PI * 9.0 * 5.0)]
        [InlineData("intersection", Math.PI * 9.0 * 5.0)]
        public void BooleanOfBoxAndCylinderGivesOneClosedShell(string operation, double expectedVolume)
        {
            Solid cylinder = Make3D.MakeCylinder(new GeoPoint(5, 5, 5), 3.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis);
            AssertOneClosedSolid(Boolean(Box(0, 0, 0, 10), cylinder, operation), expectedVolume);
        }

        // a cylinder extruded from a circle (centre 120, 20, radius 10, height 25)
        private static Solid ExtrudedCylinder()
        {
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(new Plane(new GeoPoint(120, 20, 0), GeoVector.ZAxis), new GeoPoint(120, 20, 0), 10.0);
            return (Solid)Make3D.MakePrism(circle, 25.0 * GeoVector.ZAxis, null, false);
        }

        // the extruded cylinder taken first and the box 115..135 x 15..35 x 5..25 sharing its top plane: they overlap where
        // the disc has x >= 115 and y >= 15 (the disc less two segments of 100π/3 - 25√3 plus their common corner of
        // 25π/3 - 25√3 + 25, i.e. 125π/3 + 25√3 + 25) over a height of 20
        [Theory]
        [InlineData("intersection")]
        [InlineData("union")]
        [InlineData("difference")]
        public void BooleanOfExtrudedCylinderAndBoxSharingItsTopPlane(string operation)
        {
            double overlap = 20.0 * (125.0 * Math.PI / 3.0 + 25.0 * Math.Sqrt(3.0) + 25.0), cylinder = Math.PI * 100.0 * 25.0;
            double expected = operation == "intersection" ? overlap : operation == "union" ? 8000.0 + cylinder - overlap : cylinder - overlap;
            AssertOneClosedSolid(Boolean(ExtrudedCylinder(), Box(115, 15, 5, 20), operation), expected);
        }

        // the interference check of that pair gives the overlap; so it does for the box 110..130 x 10..30 x 0..20, whose
        // walls touch the cylinder's side along four lines
        [Fact]
        public void InterferenceOfExtrudedCylinderAndBoxIsTheirOverlap()
        {
            var check = Solid.CheckInterferences(new[] { ExtrudedCylinder(), Box(115, 15, 5, 20) });
            Assert.Equal(20.0 * (125.0 * Math.PI / 3.0 + 25.0 * Math.Sqrt(3.0) + 25.0), Assert.Single(check.InterferenceSolids).Volume(1e-6), 3);
            check = Solid.CheckInterferences(new[] { ExtrudedCylinder(), Box(110, 10, 0, 20) });
            Assert.Equal(Math.PI * 100.0 * 20.0, Assert.Single(check.InterferenceSolids).Volume(1e-6), 3);
        }

        // a sphere (radius 4) about the box's corner: its seam lies in a box face, its south pole on a box edge;
        // an eighth of it is inside the box. The sphere's poles are the only open edges.
        [Theory]
        [InlineData("union", 1000.0 + 7.0 / 8.0 * 4.0 / 3.0 * Math.PI * 64.0)]
        [InlineData("difference", 1000.0 - Math.PI * 64.0 / 6.0)]
        [InlineData("intersection", Math.PI * 64.0 / 6.0)]
        public void BooleanOfBoxAndSphereAboutItsCornerCutsAnOctant(string operation, double expectedVolume)
        {
            Solid[] result = Boolean(Box(0, 0, 0, 10), Make3D.MakeSphere(new GeoPoint(10, 10, 10), 4.0), operation);
            Assert.Single(Assert.Single(result).Shells);
            Assert.Empty(result[0].Shells[0].OpenEdgesExceptPoles);
            Assert.True(BRepDiagnostics.ValidateSolidStrict(result[0], 1e-6, out string reason), reason);
            Assert.Equal(expectedVolume, result[0].Volume(1e-6), 3);
        }

        // the faces in contact cancel, the faces on common planes are joined: one box 20 x 10 x 10
        [Fact]
        public void UnionOfBoxesTouchingAlongAFaceIsOneBox()
        {
            Solid united = Solid.Unite(Box(0, 0, 0, 10), Box(10, 0, 0, 10));
            AssertOneClosedSolid(new[] { united }, 2000.0);
            Assert.Equal(6, united.Faces.Length);
        }

        [Fact]
        public void OperandsThatDoNotTouchGiveNoUnionAndNoIntersection()
        {
            Assert.Null(Solid.Unite(Box(0, 0, 0, 10), Box(20, 0, 0, 10)));
            Assert.Empty(Solid.Intersect(Box(0, 0, 0, 10), Box(20, 0, 0, 10)));
        }

        [Fact]
        public void FilletOnBoxEdgeRemovesTheCornerOutsideTheArc()
        {
            Solid box = Box(0, 0, 0, 10);
            Edge edge = box.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(10, 10, 5)) < 1e-9);
            Shell rounded = Make3D.MakeFillet(new[] { edge }, 2.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Empty(rounded.OpenEdges);
            // the corner square r*r minus the quarter circle, along the edge of length 10
            Assert.Equal(1000.0 - (4.0 - Math.PI) * 10.0, rounded.Volume(1e-6), 3);
        }

        [Fact]
        public void ChamferOnBoxEdgeCutsOffATriangularPrism()
        {
            Solid box = Box(0, 0, 0, 10);
            Edge edge = box.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(10, 10, 5)) < 1e-9);
            Face top = edge.PrimaryFace;
            IGeoObject[] result = Make3D.MakeChamfer(top, new[] { edge }, 2.0, 3.0, out Shell chamferFaces);
            Assert.NotNull(result);
            Shell chamfered = Assert.IsType<Shell>(Assert.Single(result));
            Assert.Empty(chamfered.OpenEdges);
            Assert.Equal(1000.0 - 0.5 * 2.0 * 3.0 * 10.0, chamfered.Volume(1e-6), 3);
            Assert.Single(chamferFaces.Faces);
        }

        // the edges at the corner (10, 10, 10) chamfered by 2: prisms of 2 * 2 / 2 * 10 = 20, two of them overlap at the corner
        // in d³/3, all three in d³/4
        [Theory]
        [InlineData(2, 1000.0 - 2 * 20.0 + 8.0 / 3.0)]
        [InlineData(3, 1000.0 - 3 * 20.0 + 3 * 8.0 / 3.0 - 8.0 / 4.0)]
        public void ChamferOfTheEdgesAtACornerCutsOffOverlappingPrisms(int edgeCount, double expectedVolume)
        {
            Solid box = Box(0, 0, 0, 10);
            GeoPoint corner = new GeoPoint(10, 10, 10);
            Edge[] edges = box.Edges.Where(e => (e.Vertex1.Position | corner) < 1e-9 || (e.Vertex2.Position | corner) < 1e-9)
                .OrderBy(e => Math.Abs(e.Curve3D.StartDirection.z)).Take(edgeCount).ToArray();
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            IGeoObject[] result = Make3D.MakeChamfer(top, edges, 2.0, 2.0, out Shell chamferFaces);
            Assert.NotNull(result);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(Assert.IsType<Shell>(Assert.Single(result))) }, expectedVolume);
            Assert.Equal(edgeCount, chamferFaces.Faces.Length);
        }

        // a cylinder r 10 h 20 extruded from a circle drawn as arcs of 280° and 80°: chamfer 2 on both top rim edges cuts the
        // ring 2π(10 - 2/3)·2 (Pappus), each arc's cylinder and cone face kept to its own span, not widened to a full turn
        [Fact]
        public void ChamferOfARimOfTwoUnequalArcsCutsTheWholeRing()
        {
            Ellipse longArc = Ellipse.Construct(), shortArc = Ellipse.Construct();
            longArc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, 10.0, 0.0, 280.0 * Math.PI / 180.0);
            shortArc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, 10.0, 280.0 * Math.PI / 180.0, 80.0 * Math.PI / 180.0);
            Solid cylinder = Make3D.MakePrism(Make3D.MakeFace(Path.FromSegments(new ICurve[] { longArc, shortArc }, true), null), 20.0 * GeoVector.ZAxis);
            Face top = cylinder.Shells[0].Faces.Single(f => f.Surface is PlaneSurface && f.GetExtent(0.0).Zmin > 19);
            Edge[] rim = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z > 19).ToArray();
            IGeoObject[] result = Make3D.MakeChamfer(top, rim, 2.0, 2.0, out Shell chamferFaces);
            Assert.NotNull(result);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(Assert.IsType<Shell>(Assert.Single(result))) }, Math.PI * (2000.0 - 2.0 * (10.0 - 2.0 / 3.0) * 2.0));
        }

        // the top rim of a cylinder (radius 3, height 10) rounded with radius 1: the section r² - πr²/4 outside the arc
        // swept about the axis at the distance of its centroid (Pappus)
        [Fact]
        public void FilletOfACylinderRimRemovesTheRingOutsideTheTorus()
        {
            Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 3.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis);
            Edge[] rim = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z > 9).ToArray();
            Shell rounded = Make3D.MakeFillet(rim, 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            double r = 1.0, section = r * r - Math.PI * r * r / 4.0, centroid = 3.0 - r + r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, Math.PI * 9.0 * 10.0 - section * 2.0 * Math.PI * centroid);
        }

        // a hole of radius 2 through the box cut by a prism whose circle is drawn as two arcs of 60° and 300°: its top rim,
        // two arcs running against the cone's turn, chamfered by 0.5 takes the ring 0.125 at radius 2 + 0.5 / 3 (Pappus)
        [Fact]
        public void ChamferOfAHoleRimOfUnequalArcsRemovesTheRing()
        {
            Plane bottom = new Plane(new GeoPoint(0, 0, -1), GeoVector.XAxis, GeoVector.YAxis);
            Ellipse shortArc = Ellipse.Construct(), longArc = Ellipse.Construct();
            shortArc.SetArcPlaneCenterRadiusAngles(bottom, new GeoPoint(5, 5, -1), 2.0, 0.0, Math.PI / 3.0);
            longArc.SetArcPlaneCenterRadiusAngles(bottom, new GeoPoint(5, 5, -1), 2.0, Math.PI / 3.0, 5.0 * Math.PI / 3.0);
            Solid tool = Make3D.MakePrism(Make3D.MakeFace(Path.FromSegments(new ICurve[] { shortArc, longArc }, true), null), 12.0 * GeoVector.ZAxis);
            Solid holed = Assert.Single(Solid.Subtract(Box(0, 0, 0, 10), tool));
            Edge[] rim = holed.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9).ToArray();
            Face top = holed.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            IGeoObject[] result = Make3D.MakeChamfer(top, rim, 0.5, 0.5, out Shell chamferFaces);
            Assert.NotNull(result);
            Assert.Equal(1000.0 - Math.PI * 40.0 - 0.125 * 2.0 * Math.PI * (2.0 + 0.5 / 3.0), Assert.IsType<Shell>(Assert.Single(result)).Volume(1e-6), 3);
        }

        // a box of 10 whose vertical edge at (10, 10) is rounded: the profile with a rounded corner extruded
        private static Solid FilletedBox(double radius)
        {
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(10 - radius, 10 - radius, 0), radius, 0.0, Math.PI / 2.0);
            Path profile = Path.FromSegments(new ICurve[] { Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0)),
                Line.TwoPoints(new GeoPoint(10, 0, 0), new GeoPoint(10, 10 - radius, 0)), arc,
                Line.TwoPoints(new GeoPoint(10 - radius, 10, 0), new GeoPoint(0, 10, 0)), Line.TwoPoints(new GeoPoint(0, 10, 0), new GeoPoint(0, 0, 0)) }, false);
            return Make3D.MakePrism(Make3D.MakeFace(profile, null), 10.0 * GeoVector.ZAxis);
        }

        private static Face FilletFace(Solid solid)
        {
            return solid.Shells[0].Faces.Single(f => !(f.Surface is PlaneSurface));
        }

        // the action cuts the solid with a box beyond the plane and keeps both the intersection and the difference; a hole
        // through the solid is cut across: the box's face keeps the hole, whose rim lies wholly inside the face
        [Fact]
        public void SplitByPlaneOfAFaceGivesBothParts()
        {
            Solid box = Box(0, 0, 0, 10);
            Solid halfSpace = Make3D.MakeBox(new GeoPoint(-20, -20, 4), 50 * GeoVector.XAxis, 50 * GeoVector.YAxis, 50 * GeoVector.ZAxis);
            AssertOneClosedSolid(Solid.Intersect(box, halfSpace), 600.0);
            AssertOneClosedSolid(Solid.Subtract(box, halfSpace), 400.0);
            Solid holed = Assert.Single(Solid.Subtract(box, Make3D.MakeCylinder(new GeoPoint(5, 5, -1), 2.0 * GeoVector.XAxis, 12.0 * GeoVector.ZAxis)));
            AssertOneClosedSolid(Solid.Intersect(holed, halfSpace), 600.0 - Math.PI * 4.0 * 6.0);
            AssertOneClosedSolid(Solid.Subtract(holed, halfSpace), 400.0 - Math.PI * 4.0 * 4.0);
        }

        // the block 100 x 60 x 20 with a hole of radius 5 at (50, 30): a cylinder of radius 5 at (55, 30) crossing the hole
        // (they share the lens 25π - 30.709 for r = d = 5), and a box whose face x = 55 touches the hole along one line
        [Fact]
        public void BooleanWithAToolCrossingOrTouchingAThroughHole()
        {
            Solid holed = Assert.Single(Solid.Subtract(Make3D.MakeBox(GeoPoint.Origin, 100 * GeoVector.XAxis, 60 * GeoVector.YAxis, 20 * GeoVector.ZAxis),
                Make3D.MakeCylinder(new GeoPoint(50, 30, -5), 5.0 * GeoVector.XAxis, 30.0 * GeoVector.ZAxis)));
            Solid touching = Make3D.MakeBox(new GeoPoint(55, -10, -5), 55 * GeoVector.XAxis, 80 * GeoVector.YAxis, 35 * GeoVector.ZAxis);
            AssertOneClosedSolid(Solid.Subtract(holed, touching), 66000.0 - 500.0 * Math.PI);
            AssertOneClosedSolid(Solid.Intersect(holed, touching), 54000.0);
            double lens = 50.0 * Math.PI / 3.0 - 25.0 * Math.Sqrt(3.0) / 2.0;
            AssertOneClosedSolid(Solid.Subtract(holed, Make3D.MakeCylinder(new GeoPoint(55, 30, -5), 5.0 * GeoVector.XAxis, 30.0 * GeoVector.ZAxis)),
                120000.0 - 500.0 * Math.PI - 20.0 * (25.0 * Math.PI - lens));
        }

        [Fact]
        public void RemoveFilletRestoresTheSharpEdge()
        {
            Solid rounded = FilletedBox(2.0);
            Shell restored = new RemoveFillet(rounded.Shells[0], new HashSet<Face> { FilletFace(rounded) }).Result();
            Assert.NotNull(restored);
            Assert.Empty(restored.OpenEdges);
            Assert.Equal(6, restored.Faces.Length);
            Assert.Equal(1000.0, restored.Volume(1e-6), 3);
        }

        [Fact]
        public void ResizeFilletGivesTheVolumeOfTheNewRadius()
        {
            Solid rounded = FilletedBox(2.0);
            Solid resized = RalveLin.Actions.AutomationDirectEditing.ResizeFillet(rounded, new[] { FilletFace(rounded) }, 3.0);
            AssertOneClosedSolid(new[] { resized }, 1000.0 - (9.0 - 9.0 * Math.PI / 4.0) * 10.0);
        }

        // a pocket 4 x 4 x 3 cut into the top face: its walls and floor removed, the top face is closed again
        [Fact]
        public void RemovedPocketFacesGiveTheFullBox()
        {
            Solid pocketed = Assert.Single(Solid.Subtract(Box(0, 0, 0, 10), Make3D.MakeBox(new GeoPoint(3, 3, 7), 4 * GeoVector.XAxis, 4 * GeoVector.YAxis, 5 * GeoVector.ZAxis)));
            Face[] pocket = pocketed.Shells[0].Faces.Where(f => f.GetExtent(0.0).Xmin > 3 - 1e-6 && f.GetExtent(0.0).Xmax < 7 + 1e-6
                && f.GetExtent(0.0).Ymin > 3 - 1e-6 && f.GetExtent(0.0).Ymax < 7 + 1e-6).ToArray();
            Assert.Equal(5, pocket.Length);
            Shell restored = new RemoveFaces(pocketed.Shells[0], pocket).Result();
            Assert.NotNull(restored);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(restored) }, 1000.0);
        }

        // the box hollowed with the top face open: walls and floor of 1 inside
        [Fact]
        public void ShellOfABoxOpenAtTheTopHasWallsOfTheThickness()
        {
            Solid box = Box(0, 0, 0, 10);
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            Solid hollow = RalveLin.Actions.AutomationDirectEditing.Shell(box, new[] { top }, 1.0);
            AssertOneClosedSolid(new[] { hollow }, 1000.0 - 8 * 8 * 9);
        }

        [Fact]
        public void OffsetOfTheTopFaceRaisesTheBox()
        {
            Solid box = Box(0, 0, 0, 10);
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            Solid offset = RalveLin.Actions.AutomationDirectEditing.Offset(box, new[] { top }, 2.0);
            AssertOneClosedSolid(new[] { offset }, 1200.0);
        }

        // the top face moved up and turned about its front edge: the neighbouring faces follow
        [Fact]
        public void MovedTopFaceStretchesTheBox()
        {
            Solid box = Box(0, 0, 0, 10);
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            Parametric parametric = new Parametric(box.Shells[0]);
            parametric.MoveFaces(new Dictionary<Face, GeoVector> { { top, 3.0 * GeoVector.ZAxis } }, 3.0 * GeoVector.ZAxis);
            Assert.True(parametric.Apply());
            AssertOneClosedSolid(new[] { Solid.MakeSolid(parametric.Result()) }, 1300.0);
        }

        // the vertical edges would turn over: no result
        [Fact]
        public void TopFaceMovedBelowTheBottomIsRefused()
        {
            Solid box = Box(0, 0, 0, 10);
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            Parametric parametric = new Parametric(box.Shells[0]);
            parametric.MoveFaces(new Dictionary<Face, GeoVector> { { top, -12.0 * GeoVector.ZAxis } }, -12.0 * GeoVector.ZAxis);
            Assert.False(parametric.Apply());
            Assert.Null(parametric.Result());
        }

        [Fact]
        public void RotatedTopFaceGivesAWedgeTop()
        {
            Solid box = Box(0, 0, 0, 10);
            Face top = box.Shells[0].Faces.Single(f => f.GetExtent(0.0).Zmin > 10 - 1e-6);
            Axis axis = new Axis(new GeoPoint(0, 0, 10), GeoVector.XAxis);
            ModOp rotation = ModOp.Rotate(axis.Location, axis.Direction, new SweepAngle(Math.Atan(0.2)));
            Parametric parametric = new Parametric(box.Shells[0]);
            parametric.RotateFaces(new Dictionary<Face, ModOp> { { top, rotation } }, axis);
            Assert.True(parametric.Apply());
            // the top rises from 10 at y=0 to 12 at y=10
            AssertOneClosedSolid(new[] { Solid.MakeSolid(parametric.Result()) }, 1100.0);
        }

        // the three edges at the corner (10, 10, 10) rounded: three quarter cylinders of length 8 and an eighth of a sphere
        [Fact]
        public void FilletOfThreeEdgesAtACornerEndsInASphere()
        {
            Solid box = Box(0, 0, 0, 10);
            GeoPoint corner = new GeoPoint(10, 10, 10);
            Edge[] edges = box.Edges.Where(e => (e.Vertex1.Position | corner) < 1e-9 || (e.Vertex2.Position | corner) < 1e-9).ToArray();
            Shell rounded = Make3D.MakeFillet(edges, 2.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Empty(rounded.OpenEdges);
            double r = 2.0, edgeCut = (r * r - Math.PI * r * r / 4.0) * 8.0, cornerCut = r * r * r - Math.PI * r * r * r / 6.0;
            Assert.Equal(1000.0 - 3 * edgeCut - cornerCut, rounded.Volume(1e-6), 3);
        }

        // a hole of radius 2 through the box widened to radius 3: the cylinder is scaled across its axis
        [Fact]
        public void ChangedHoleRadiusGivesTheVolumeOfTheNewHole()
        {
            Solid holed = Assert.Single(Solid.Subtract(Box(0, 0, 0, 10), Make3D.MakeCylinder(new GeoPoint(5, 5, -1), 2.0 * GeoVector.XAxis, 12.0 * GeoVector.ZAxis)));
            Face[] hole = holed.Shells[0].Faces.Where(f => f.Surface is CylindricalSurface).ToArray();
            Parametric parametric = new Parametric(holed.Shells[0]);
            Assert.True(parametric.ModifyRadius(Parametric.ExpandPeriodicOffsetFaces(hole), 3.0));
            Assert.True(parametric.Apply());
            AssertOneClosedSolid(new[] { Solid.MakeSolid(parametric.Result()) }, 1000.0 - Math.PI * 9.0 * 10.0);
        }

        [Fact]
        public void PlaneFaceHasNoRadiusToChange()
        {
            Solid box = Box(0, 0, 0, 10);
            Assert.False(new Parametric(box.Shells[0]).ModifyRadius(new[] { box.Shells[0].Faces[0] }, 3.0));
        }

        // the top rim of a cylinder (radius 3, height 10) set to radius 2: the side becomes a cone, a frustum remains
        [Fact]
        public void NewRimRadiusTurnsTheCylinderIntoAFrustum()
        {
            Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 3.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis);
            Edge[] rim = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && e.Curve3D.StartPoint.z > 9).ToArray();
            Parametric parametric = new Parametric(cylinder.Shells[0]);
            Assert.True(parametric.ModifyEdgeRadius(rim, 2.0));
            Assert.True(parametric.Apply());
            Assert.All(parametric.Result().Faces.Where(f => !(f.Surface is PlaneSurface)), f => Assert.IsType<ConicalSurface>(f.Surface));
            AssertOneClosedSolid(new[] { Solid.MakeSolid(parametric.Result()) }, Math.PI * 10.0 * (9.0 + 6.0 + 4.0) / 3.0);
        }

        // the two top edges at the corner (10, 10, 10) rounded, the vertical edge there stays sharp: the two quarter
        // cylinders of length 10 meet in a mitre, where the corner cube of side r is cut only once
        [Fact]
        public void FilletOfTwoEdgesAtACornerMeetsInAMitre()
        {
            Solid box = Box(0, 0, 0, 10);
            GeoPoint corner = new GeoPoint(10, 10, 10);
            Edge[] edges = box.Edges.Where(e => ((e.Vertex1.Position | corner) < 1e-9 || (e.Vertex2.Position | corner) < 1e-9) && Math.Abs(e.Curve3D.StartDirection.z) < 0.5).ToArray();
            Shell rounded = Make3D.MakeFillet(edges, 2.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Empty(rounded.OpenEdges);
            // in the corner cube (u, v, w in [0, r]) the part outside both cylinders is removed twice: integral of (r - sqrt(r² - w²))²
            double r = 2.0, edgeCut = (r * r - Math.PI * r * r / 4.0) * 10.0, twice = 2.0 * r * r * r - r * r * r / 3.0 - Math.PI * r * r * r / 2.0;
            Assert.Equal(1000.0 - 2 * edgeCut + twice, rounded.Volume(1e-6), 3);
        }

        // two opposite edges of the top face are no mitred pair: they are rounded one after the other, each along its full length
        [Fact]
        public void FilletOfTwoOppositeEdgesRoundsEachAlongItsLength()
        {
            Solid box = Box(0, 0, 0, 10);
            Edge[] edges = box.Edges.Where(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(5, 0, 10)) < 1e-9 || (e.Curve3D.PointAt(0.5) | new GeoPoint(5, 10, 10)) < 1e-9).ToArray();
            Shell rounded = Make3D.MakeFillet(edges, 2.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Empty(rounded.OpenEdges);
            Assert.Equal(1000.0 - 2 * (4.0 - Math.PI) * 10.0, rounded.Volume(1e-6), 3);
        }

        // the tangent points of both fillets would pass each other on the top face
        [Fact]
        public void FilletRadiusThatConsumesTheFaceGivesNoResult()
        {
            Solid box = Box(0, 0, 0, 10);
            GeoPoint corner = new GeoPoint(10, 10, 10);
            Edge[] edges = box.Edges.Where(e => ((e.Vertex1.Position | corner) < 1e-9 || (e.Vertex2.Position | corner) < 1e-9) && Math.Abs(e.Curve3D.StartDirection.z) < 0.5).ToArray();
            Assert.Null(Make3D.MakeFillet(edges, 11.0, out Shell filletFaces));
        }

        // three top edges rounded with radius 6: on the middle one the tangent points of its two corners pass each other
        [Fact]
        public void FilletRadiusOverHalfTheMiddleOfThreeEdgesGivesNoResult()
        {
            Edge[] edges = Box(0, 0, 0, 10).Edges.Where(e => Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9 && (e.Curve3D.PointAt(0.5) | new GeoPoint(5, 0, 10)) > 1e-9).ToArray();
            Assert.Null(Make3D.MakeFillet(edges, 6.0, out Shell filletFaces));
        }

        // a box 100 x 60 x 20, its top front edge with radius 50: the round's tangent line on the top face (y 50) lies inside it,
        // the one on the front face (z -30) lies below the box, so no fillet is cut
        [Fact]
        public void FilletRadiusWiderThanAFaceBesideTheEdgeGivesNoResult()
        {
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100.0 * GeoVector.XAxis, 60.0 * GeoVector.YAxis, 20.0 * GeoVector.ZAxis);
            Edge edge = box.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(50, 0, 20)) < 1e-9);
            Assert.Null(Make3D.MakeFillet(new[] { edge }, 50.0, out Shell filletFaces));
        }

        // a box 100 x 60 x 20 rounded r 10 along its top front edge, then its top right edge (now from (100, 10, 20)) r 5: the
        // corner square r*r minus the quarter circle along the 50 of the edge, and its part under the first round (21.39319)
        [Fact]
        public void FilletBesideALargerRoundEndsOnItsTangentLine()
        {
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 100.0 * GeoVector.XAxis, 60.0 * GeoVector.YAxis, 20.0 * GeoVector.ZAxis);
            Solid first = Solid.MakeSolid(Make3D.MakeFillet(new[] { box.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(50, 0, 20)) < 1e-9) }, 10.0, out Shell firstFaces));
            Edge edge = first.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(100, 35, 20)) < 1e-9);
            Shell rounded = Make3D.MakeFillet(new[] { edge }, 5.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Empty(rounded.OpenEdges);
            Assert.Equal(first.Volume(1e-6) - (25.0 - Math.PI * 25.0 / 4.0) * 50.0 - 21.39319, rounded.Volume(1e-6), 2);
        }

        // the top edge on y 0 of a prism of a right trapezoid: the top face's corner at (10, 0) is acute, so the round's tangent line
        // there ends on the slanted side (x 10 - y / 3), not square to the edge; the round is cut along the edge up to that side
        [Fact]
        public void FilletOfAnEdgeAtAnAcuteCornerOfAFaceIsCutUpToTheSlantedSide()
        {
            Face trapezoid = Make3D.MakeFace(Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0), new GeoPoint(8, 6, 0), new GeoPoint(0, 6, 0) }, true), null);
            Solid prism = Make3D.MakePrism(trapezoid, 4 * GeoVector.ZAxis);
            Edge edge = prism.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(5, 0, 4)) < 1e-9);
            Shell rounded = Make3D.MakeFillet(new[] { edge }, 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            // the section 1 - pi / 4 along the length 10 - y / 3, whose moment in y is 5 / 6 - pi / 4
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, 216.0 - 10.0 * (1.0 - Math.PI / 4.0) + (5.0 / 6.0 - Math.PI / 4.0) / 3.0);
        }

        // a prism of a right trapezoid has six planes and eight vertices as a box has: all its twelve edges rounded in one command
        // are refused as before, not rounded as the box spanned by the edges at one right-angled corner
        [Fact]
        public void FilletOfAllEdgesOfATrapezoidPrismGivesNoResult()
        {
            Face trapezoid = Make3D.MakeFace(Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0), new GeoPoint(8, 6, 0), new GeoPoint(0, 6, 0) }, true), null);
            Assert.Null(Make3D.MakeFillet(Make3D.MakePrism(trapezoid, 4 * GeoVector.ZAxis).Edges, 0.5, out Shell filletFaces));
        }

        // the inner edge of an L (a 10 x 10 square without its 5 x 5 quarter, extruded 10) rounded with radius 1: the corner
        // square r² outside the quarter circle is added along the edge
        [Fact]
        public void FilletOfTheInnerEdgeOfAnLAddsTheCornerOutsideTheArc()
        {
            Path profile = Path.FromSegments(new ICurve[] { Line.TwoPoints(new GeoPoint(0, 0, 0), new GeoPoint(10, 0, 0)), Line.TwoPoints(new GeoPoint(10, 0, 0), new GeoPoint(10, 5, 0)),
                Line.TwoPoints(new GeoPoint(10, 5, 0), new GeoPoint(5, 5, 0)), Line.TwoPoints(new GeoPoint(5, 5, 0), new GeoPoint(5, 10, 0)),
                Line.TwoPoints(new GeoPoint(5, 10, 0), new GeoPoint(0, 10, 0)), Line.TwoPoints(new GeoPoint(0, 10, 0), new GeoPoint(0, 0, 0)) }, false);
            Solid block = Make3D.MakePrism(Make3D.MakeFace(profile, null), 10.0 * GeoVector.ZAxis);
            Edge inner = block.Edges.Single(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(5, 5, 5)) < 1e-9);
            Shell rounded = Make3D.MakeFillet(new[] { inner }, 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, 750.0 + (1.0 - Math.PI / 4.0) * 10.0);
        }

        // a cylinder boss (radius 2) standing 5 high on the box, its root rounded with radius 1: the section r² - πr²/4
        // outside the arc is added round the boss at the distance of its centroid (Pappus)
        [Fact]
        public void FilletAtTheRootOfACylinderBossAddsTheRingOutsideTheTorus()
        {
            Solid bossed = Solid.Unite(Box(0, 0, 0, 10), Make3D.MakeCylinder(new GeoPoint(5, 5, 5), 2.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis));
            Edge[] root = bossed.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9).ToArray();
            Shell rounded = Make3D.MakeFillet(root, 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            double r = 1.0, section = r * r - Math.PI * r * r / 4.0, centroid = 2.0 + r - r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, 1000.0 + Math.PI * 4.0 * 5.0 + section * 2.0 * Math.PI * centroid);
        }

        // both rims of a cylinder (radius 3, height 10) rounded with radius 1 at once: two rings of section r² - πr²/4 go
        [Fact]
        public void FilletOfBothRimsOfACylinderRemovesTwoRings()
        {
            Solid cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 3.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis);
            Edge[] rims = cylinder.Shells[0].Edges.Where(e => e.Curve3D is Ellipse).ToArray();
            Shell rounded = Make3D.MakeFillet(rims, 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            double r = 1.0, section = r * r - Math.PI * r * r / 4.0, centroid = 3.0 - r + r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, Math.PI * 9.0 * 10.0 - 2.0 * section * 2.0 * Math.PI * centroid);
        }

        // a sphere wholly inside the box (no face cut) subtracted: one solid, the box with the sphere turned inward as its void
        [Fact]
        public void DifferenceOfASphereInsideTheBoxLeavesAVoid()
        {
            Solid[] result = Solid.Subtract(Box(0, 0, 0, 10), Make3D.MakeSphere(new GeoPoint(5, 5, 5), 3.0));
            Assert.Single(result);
            Assert.Equal(2, result[0].Shells.Length);
            Assert.Equal(1000.0 - 36.0 * Math.PI, result[0].Volume(1e-6), 3);
            Assert.True(BRepDiagnostics.ValidateSolidStrict(result[0], Precision.eps, out string reason), reason);
            Assert.False(result[0].Contains(new GeoPoint(5, 5, 5)));
            Assert.True(result[0].Contains(new GeoPoint(1, 1, 1)));
        }

        // a box 100 x 60 x 20 with a half-sphere dimple (r 10) in its top, whose pole edges stay open: a top edge far from it
        // is rounded r 5 as on the plain box, the corner square r*r minus the quarter circle taken along the edge of length 100
        [Fact]
        public void FilletOnAnEdgeOfABoxWithASphericalDimpleRemovesTheCornerOutsideTheArc()
        {
            Solid dimpled = Assert.Single(Solid.Subtract(Make3D.MakeBox(GeoPoint.Origin, 100.0 * GeoVector.XAxis, 60.0 * GeoVector.YAxis, 20.0 * GeoVector.ZAxis),
                Make3D.MakeSphere(new GeoPoint(50, 30, 20), 10.0)));
            Edge edge = dimpled.Edges.First(e => (e.Curve3D.PointAt(0.5) | new GeoPoint(50, 0, 20)) < 1e-9);
            Shell rounded = Make3D.MakeFillet(new[] { edge }, 5.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            Assert.Equal(dimpled.Volume(1e-6) - (25.0 - Math.PI * 25.0 / 4.0) * 100.0, rounded.Volume(1e-6), 3);
        }

        // a rounded slot (4 x 8, its ends half circles of radius 2) standing 5 high on a 20 x 20 x 10 box, and the four edges of its root
        private static Edge[] SlotBossRoot()
        {
            Plane top = new Plane(new GeoPoint(0, 0, 10), GeoVector.XAxis, GeoVector.YAxis);
            Ellipse right = Ellipse.Construct(), left = Ellipse.Construct();
            right.SetArcPlaneCenterRadiusAngles(top, new GeoPoint(12, 10, 10), 2.0, -Math.PI / 2.0, Math.PI);
            left.SetArcPlaneCenterRadiusAngles(top, new GeoPoint(8, 10, 10), 2.0, Math.PI / 2.0, Math.PI);
            Path slot = Path.FromSegments(new ICurve[] { Line.TwoPoints(new GeoPoint(8, 8, 10), new GeoPoint(12, 8, 10)), right,
                Line.TwoPoints(new GeoPoint(12, 12, 10), new GeoPoint(8, 12, 10)), left }, false);
            Solid bossed = Solid.Unite(Make3D.MakeBox(GeoPoint.Origin, 20.0 * GeoVector.XAxis, 20.0 * GeoVector.YAxis, 10.0 * GeoVector.ZAxis),
                Make3D.MakePrism(Make3D.MakeFace(slot, null), 5.0 * GeoVector.ZAxis));
            return bossed.Shells[0].Edges.Where(e => Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9 && (e.Curve3D.PointAt(0.5) | new GeoPoint(10, 10, 10)) < 5.0).ToArray();
        }

        // the slot boss's root rounded with radius 1: the section r² - πr²/4 outside the arc is added along the two straight
        // sides and round the two ends (Pappus)
        [Fact]
        public void FilletAtTheRootOfASlotBossAddsTheSectionAlongItsOutline()
        {
            Shell rounded = Make3D.MakeFillet(SlotBossRoot(), 1.0, out Shell filletFaces);
            Assert.NotNull(rounded);
            double r = 1.0, section = r * r - Math.PI * r * r / 4.0, centroid = 2.0 + r - r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, 4000.0 + 5.0 * (16.0 + 4.0 * Math.PI) + section * (8.0 + 2.0 * Math.PI * centroid));
            Assert.True(BRepDiagnostics.ValidateSolidStrict(Solid.MakeSolid(rounded), Precision.eps, out string reason), reason);
        }

        // a fillet radius (6) above the boss's height (5) does not fit below the boss's top: no result
        [Fact]
        public void FilletAtTheRootOfABossHigherThanTheBossIsRefused()
        {
            Assert.Null(Make3D.MakeFillet(SlotBossRoot(), 6.0, out Shell filletFaces));
        }

        // a cylinder boss (radius 2, 5 high) on the box, its root rounded with radius 1, and the two torus halves of that fillet
        private static Solid BossWithRootFillet(out Face[] torus)
        {
            Solid bossed = Solid.Unite(Box(0, 0, 0, 10), Make3D.MakeCylinder(new GeoPoint(5, 5, 5), 2.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis));
            Edge[] root = bossed.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9).ToArray();
            Solid rounded = Solid.MakeSolid(Make3D.MakeFillet(root, 1.0, out Shell filletFaces));
            torus = rounded.Shells[0].Faces.Where(f => f.Surface is ToroidalSurface).ToArray();
            Assert.Equal(2, torus.Length);
            return rounded;
        }

        // the root fillet removed as the remove-fillet action does: the box with the plain boss comes back
        [Fact]
        public void RemovedRootFilletOfACylinderBossGivesTheBoxAndThePlainBoss()
        {
            Solid rounded = BossWithRootFillet(out Face[] torus);
            Shell restored = new RemoveFillet(rounded.Shells[0], new HashSet<Face>(torus)).Result();
            Assert.NotNull(restored);
            Assert.DoesNotContain(restored.Faces, f => f.Surface is ToroidalSurface);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(restored) }, 1000.0 + Math.PI * 4.0 * 5.0);
        }

        // the root fillet's radius changed from 1 to 1.5 (one torus half picked, its whole ring follows): the ring of the new
        // section r² - πr²/4 at its centroid (Pappus)
        [Fact]
        public void ResizedRootFilletOfACylinderBossGivesTheRingOfTheNewRadius()
        {
            Solid rounded = BossWithRootFillet(out Face[] torus);
            Solid resized = RalveLin.Actions.AutomationDirectEditing.ResizeFillet(rounded, new[] { torus[0] }, 1.5);
            double r = 1.5, section = r * r - Math.PI * r * r / 4.0, centroid = 2.0 + r - r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { resized }, 1000.0 + Math.PI * 4.0 * 5.0 + section * 2.0 * Math.PI * centroid);
        }

        // the top rim of a hole (radius 2) through the box rounded with radius 0.5: the section r² - πr²/4 goes from the
        // material outside the hole wall, its centroid at R + r - r/(6(1 - π/4)) from the axis (Pappus)
        [Fact]
        public void FilletOfAHoleRimRemovesTheRingOutsideTheHoleWall()
        {
            Solid holed = Assert.Single(Solid.Subtract(Box(0, 0, 0, 10), Make3D.MakeCylinder(new GeoPoint(5, 5, -1), 2.0 * GeoVector.XAxis, 12.0 * GeoVector.ZAxis)));
            Edge[] rim = holed.Shells[0].Edges.Where(e => e.Curve3D is Ellipse && Math.Abs(e.Curve3D.PointAt(0.5).z - 10.0) < 1e-9).ToArray();
            Shell rounded = Make3D.MakeFillet(rim, 0.5, out Shell filletFaces);
            Assert.NotNull(rounded);
            double r = 0.5, section = r * r - Math.PI * r * r / 4.0, centroid = 2.0 + r - r / 6.0 / (1.0 - Math.PI / 4.0);
            AssertOneClosedSolid(new[] { Solid.MakeSolid(rounded) }, 1000.0 - Math.PI * 4.0 * 10.0 - section * 2.0 * Math.PI * centroid);
        }

        // the two 270° arcs (radius 5) of a pac-man prism's round face rebuilt from their pcurves: the top arc runs backward on
        // the face and must still pass through (-5/√2, 5/√2, 10), not round the other side of the seam
        [Fact]
        public void ArcsRebuiltFromTheirPCurvesStayOnTheirSideOfTheSeam()
        {
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, 5.0, 0.0, 1.5 * Math.PI);
            Path profile = Path.FromSegments(new ICurve[] { arc, Line.TwoPoints(arc.EndPoint, GeoPoint.Origin), Line.TwoPoints(GeoPoint.Origin, arc.StartPoint) }, false);
            Face round = Make3D.MakePrism(Make3D.MakeFace(profile, null), 10.0 * GeoVector.ZAxis).Shells[0].Faces.Single(f => f.Surface is CylindricalSurface);
            Edge[] arcs = round.AllEdges.Where(e => e.Curve3D is Ellipse).ToArray();
            typeof(BRepOperation).GetMethod("SynchronizeEdges3DFromFacePCurveForIxviTo", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).Invoke(null, new object[] { round, arcs, false, "test" });
            foreach (Edge edge in arcs)
                Assert.True((edge.Curve3D.PointAt(0.5) | new GeoPoint(-5.0 / Math.Sqrt(2.0), 5.0 / Math.Sqrt(2.0), edge.Vertex1.Position.z)) < 1e-6);
        }

        // the spherical corner between the bottom of a cylinder (radius 2) and a half of its rim, whose ends are a half turn
        // apart: every point of the face lies on the sphere of radius 2 touching the bottom plane
        [Fact]
        public void SphereCornerOnAHalfRimLiesOnTheSphere()
        {
            Shell cylinder = Make3D.MakeCylinder(GeoPoint.Origin, 2.0 * GeoVector.XAxis, 10.0 * GeoVector.ZAxis).Shells[0];
            Face side = cylinder.Faces.First(f => f.Surface is CylindricalSurface);
            Face bottom = cylinder.Faces.Single(f => f.Surface is PlaneSurface && Math.Abs(f.Surface.PointAt(GeoPoint2D.Origin).z) < 1e-9);
            Edge halfRim = side.AllEdges.Single(e => e.Curve3D is Ellipse && bottom.AllEdges.Contains(e));
            Face corner = (Face)typeof(BRepOperation).GetMethod("MakeExistingFilletDegeneratePlaneCylinderSphereFaceForIxviTo", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic)
                .Invoke(null, new object[] { bottom, halfRim, side, (ICylinder)side.Surface, 2.0, "test" });
            Assert.NotNull(corner);
            BoundingRect domain = corner.Domain;
            for (int i = 0; i <= 4; ++i)
                Assert.Equal(2.0, corner.Surface.PointAt(new GeoPoint2D(domain.Left + (domain.Right - domain.Left) * i / 4.0, (domain.Bottom + domain.Top) / 2.0)) | new GeoPoint(0, 0, 2), 6);
        }
    }
}

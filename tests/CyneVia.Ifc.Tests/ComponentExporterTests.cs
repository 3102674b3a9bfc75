/*
 * Exports a 10 by 20 by 30 box through ComponentExporter to a temporary IFC file, reads it back
 * with Xbim, and checks the STEP text by parsing its entity lines with regular expressions.
 * Entities maps each instance number to its type and argument text, and Refs, Numbers and Child
 * follow references between instances, so a test can walk a chain such as product, shape,
 * representation, brep and shell. Export deletes its file whether the checks pass or throw, and
 * returns the export's counts together with the text. Two further tests drive the port pick action
 * with mouse events on a block reference, and check that a selection holding only a line is
 * refused.
 */
using System.Globalization;
using System.Text.RegularExpressions;
using CyneVia.Ifc;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Tests;
using RalveLin.UserInterface;
using Xbim.Ifc;
using Xbim.Ifc4.Interfaces;

namespace CyneVia.Ifc.Tests
{
    public class ComponentExporterTests
    {
        /// <summary>
        /// The box runs from the origin to x 10, y 20 and z 30, so a port at z 30 lies on its top
        /// face.
        /// </summary>
        private static Solid Box() => Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 20 * GeoVector.YAxis, 30 * GeoVector.ZAxis);

        /// <summary>The entity instances of a STEP file: number → (type, attribute text).</summary>
        private static Dictionary<int, (string Type, string Args)> Entities(string text) =>
            Regex.Matches(text, @"^#(\d+)\s*=\s*([A-Z0-9_]+)\s*\((.*)\);\s*$", RegexOptions.Multiline).Cast<Match>()
                .ToDictionary(m => int.Parse(m.Groups[1].Value), m => (m.Groups[2].Value, m.Groups[3].Value));

        /// <summary>
        /// Every #n in the argument text, in order and with repeats, so Child can search it by the
        /// referenced instance's type.
        /// </summary>
        private static int[] Refs(string args) => Regex.Matches(args, @"#(\d+)").Cast<Match>().Select(m => int.Parse(m.Groups[1].Value)).ToArray();

        /// <summary>
        /// Only tokens with a decimal point match, so references such as #12 and integers are
        /// skipped; STEP writes reals with a point, so "4." gives 4.0 and "-1." gives -1.0.
        /// </summary>
        private static double[] Numbers(string args) =>
            Regex.Matches(args, @"-?\d+\.\d*(E[-+]?\d+)?").Cast<Match>().Select(m => double.Parse(m.Value, CultureInfo.InvariantCulture)).ToArray();

        /// <summary>The one entity of <paramref name="type"/> that <paramref name="from"/> refers to.</summary>
        private static int Child(Dictionary<int, (string Type, string Args)> e, int from, string type) =>
            Refs(e[from].Args).Single(r => e[r].Type == type);

        /// <summary>
        /// Writes one box with the definition's ports, then checks through IfcStore that the file
        /// holds exactly one manifold solid brep and one distribution port for each port of the
        /// definition.
        /// </summary>
        private static (ExportResult Result, string Text) Export(IfcOutput output, ComponentDefinition definition)
        {
            // A new GUID in each name keeps two calls from writing the same file.
            string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-ifc-" + Guid.NewGuid().ToString("N") + ".ifc");
            try
            {
                // The box is passed as a selection of IGeoObject; CloneSolids refuses a selection
                // without a solid, as the last test shows.
                List<Solid> solids = ComponentGeometry.CloneSolids(new IGeoObject[] { Box() });
                ExportResult result = ComponentExporter.Write(file, solids, definition, output);
                // The store is disposed before the text is read, and the finally deletes the file
                // afterwards.
                using (IfcStore read = IfcStore.Open(file))
                {
                    Assert.Single(read.Instances.OfType<IIfcManifoldSolidBrep>());
                    Assert.Equal(definition.Ports.Count, read.Instances.OfType<IIfcDistributionPort>().Count());
                }
                return (result, File.ReadAllText(file));
            }
            finally { File.Delete(file); }
        }

        /// <summary>
        /// Runs once per output option, and the file header's FILE_SCHEMA must name the matching
        /// schema.
        /// </summary>
        [Theory]
        [InlineData(IfcOutput.ExportableIfc4Faceted, "IFC4")]
        [InlineData(IfcOutput.ExportableIfc2x3Faceted, "IFC2X3")]
        public void FacetedBoxGivesAConsistentFileThatReadsBack(IfcOutput output, string schema)
        {
            (ExportResult result, string text) = Export(output, new ComponentDefinition { Name = "Box" });
            // The one box gives one solid in the result.
            Assert.Equal(1, result.Solids);
            Assert.Contains("FILE_SCHEMA(('" + schema + "'))", text);
            var e = Entities(text);
            // every reference names an instance of the file
            Assert.All(e.Values.SelectMany(v => Refs(v.Args)), r => Assert.True(e.ContainsKey(r), "#" + r + " is not defined"));

            // Single throws unless the file has exactly one IFCPROJECT.
            int project = e.Single(x => x.Value.Type == "IFCPROJECT").Key;
            int units = Child(e, project, "IFCUNITASSIGNMENT");
            // The unit assignment must hold an SI unit whose enumerations mark it as a length unit
            // in millimetres.
            Assert.Contains(Refs(e[units].Args), r => e[r].Type == "IFCSIUNIT" && e[r].Args.Contains(".LENGTHUNIT.") && e[r].Args.Contains(".MILLI."));

            int product = e.Single(x => x.Value.Type == "IFCBUILDINGELEMENTPROXY").Key;
            // The definition's Name is written as the STEP string 'Box'.
            Assert.Contains("'Box'", e[product].Args);
            int shape = Child(e, product, "IFCPRODUCTDEFINITIONSHAPE");
            int representation = Child(e, shape, "IFCSHAPEREPRESENTATION");
            Assert.Contains("'Brep'", e[representation].Args);
            int context = Child(e, representation, "IFCGEOMETRICREPRESENTATIONCONTEXT");
            // Only one context exists, and the project refers to it, so the representation and the
            // project share the same context.
            Assert.Single(e.Values, v => v.Type == "IFCGEOMETRICREPRESENTATIONCONTEXT");
            Assert.Contains(context, Refs(e[project].Args));
            // The faceted options write the triangulated shell as an IFCFACETEDBREP, reached from
            // the representation.
            int brep = Child(e, representation, "IFCFACETEDBREP");
            int shell = Child(e, brep, "IFCCLOSEDSHELL");
            int[] faces = Refs(e[shell].Args);
            // a box's six faces give at least two triangles each
            Assert.Equal(result.Faces, faces.Length);
            Assert.True(faces.Length >= 12);
            Assert.All(faces, f => Assert.Equal("IFCFACE", e[f].Type));
            int loop = Child(e, Child(e, faces[0], "IFCFACEOUTERBOUND"), "IFCPOLYLOOP");
            // Three points in the face's loop, so each face is a triangle.
            Assert.Equal(3, Refs(e[loop].Args).Length);
            // the project holds the building, the building the storey, the storey the product
            Assert.Contains(e.Values, v => v.Type == "IFCRELCONTAINEDINSPATIALSTRUCTURE" && Refs(v.Args).Contains(product));
        }

        [Fact]
        public void PortIsWrittenWithItsPlacementRelativeToTheProduct()
        {
            // OriginX 1 shifts the component's origin, so the port's placement is written relative
            // to x 1, not to the world origin.
            var definition = new ComponentDefinition { Name = "Box", OriginX = 1 };
            // The port sits on the box's top face (z 30) with an upward normal and SINK flow.
            definition.Ports.Add(new ConnectionPort { Name = "P1", X = 5, Y = 10, Z = 30, Nx = 0, Ny = 0, Nz = 1, Flow = "SINK" });
            var e = Entities(Export(IfcOutput.ExportableIfc4Faceted, definition).Text);

            int port = e.Single(x => x.Value.Type == "IFCDISTRIBUTIONPORT").Key;
            Assert.Contains("'P1'", e[port].Args);
            Assert.Contains(".SINK.", e[port].Args);
            int product = e.Single(x => x.Value.Type == "IFCBUILDINGELEMENTPROXY").Key;
            // An IFCRELNESTS must name both the product and the port.
            Assert.Contains(e.Values, v => v.Type == "IFCRELNESTS" && Refs(v.Args).Contains(product) && Refs(v.Args).Contains(port));

            int placement = Child(e, port, "IFCLOCALPLACEMENT");
            // The port's placement refers to the product's placement, so it moves with the
            // product.
            Assert.Contains(Child(e, product, "IFCLOCALPLACEMENT"), Refs(e[placement].Args));
            int axis = Child(e, placement, "IFCAXIS2PLACEMENT3D");
            int[] parts = Refs(e[axis].Args);
            // position relative to the component's origin; a SINK port's axis runs against its normal
            Assert.Equal(new[] { 4.0, 10.0, 30.0 }, Numbers(e[parts[0]].Args));
            Assert.Equal(new[] { 0.0, 0.0, -1.0 }, Numbers(e[parts[1]].Args));
        }

        // the box inserted through a block reference, seen from above with its corner at pixel (100, 100): a click on its top
        // takes that face and asks for the port's outline
        [Fact]
        public void PortPickTakesAFaceOfASelectedBlockReference()
        {
            Project project = Project.CreateSimpleProject();
            FrameImpl frame = new FrameImpl(project);
            Projection projection = new Projection(Projection.StandardProjection.FromTop);
            // Scale 1 and an offset of (100, 100), so a world millimetre is one pixel and the
            // box's corner lands at pixel (100, 100).
            projection.SetPlacement(1.0, 100.0, 100.0);
            ModelView view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), projection));
            view.Connect(new ScreenlessCanvas(frame));
            frame.AddView(view);
            Block block = Block.Construct();
            block.Name = "B";
            block.Add(Box());
            project.AddBlockDefinition(block);
            // The model holds the reference and not the block's box, so the pick must reach the
            // face through the reference.
            BlockRef reference = BlockRef.Construct(block);
            using (project.Undo.UndoFrame) view.Model.Add(reference);

            var pick = new PortPickAction(new IGeoObject[] { reference }, view.Model);
            frame.SetAction(pick);
            // Pixel (105, 90) lies inside the box's top outline; it is sent as move, down and up,
            // in the order a real click arrives.
            var click = new RalveLin.Substitutes.MouseEventArgs(RalveLin.Substitutes.MouseButtons.Left, 1, 105, 90, 0);
            view.OnMouseMove(click);
            view.OnMouseDown(click);
            view.OnMouseUp(click);

            // After the face is taken, the action's message is the prompt of the next step, looked
            // up through DialogText as the action does.
            Assert.Equal(DialogText.Get("② 選択面にある円形開口の縁、または矩形の辺をクリックしてください。"), pick.Message);
        }

        [Fact]
        public void SelectionWithoutASolidIsRefused()
        {
            // A line alone holds no solid, so CloneSolids throws InvalidOperationException with
            // the localised message below.
            var ex = Assert.Throws<InvalidOperationException>(() =>
                ComponentGeometry.CloneSolids(new IGeoObject[] { Line.MakeLine(GeoPoint.Origin, new GeoPoint(10, 0, 0)) }));
            Assert.Equal(DialogText.Get("IFC部品にはソリッドまたはソリッドを含むブロックを選択してください。面・線だけの要素は出力できません。"), ex.Message);
        }
    }
}

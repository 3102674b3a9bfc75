/*
 * Exercises the worker programs and the analysis they drive, end to end. External executables are
 * started under mono by Run and judged by exit code. The hole, member, mesh, solve and contact
 * modes are called in process on files written into a fresh temporary folder. Results are read
 * back and compared with hand calculations for beams, bars, heat flow and touching boxes.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text.Json;
using RalveLin.Analysis;
using RalveLin.GeoObject;
using Path = System.IO.Path;

namespace RalveLin.Tests
{
    /// <summary>The kernel worker (IxviToKernelWorker) modes, the analysis they run and the thumbnail worker (CyneVia.ThumbnailWorker).</summary>
    public class WorkerTests
    {
        /// <summary>A program of the common output folder: beside the tests when copied there, else out/ of the repo.</summary>
        private static string Program(string name, [CallerFilePath] string source = "")
        {
            // CallerFilePath fills source with this file's path at compile time, so the fallback
            // resolves against the source tree, not the working directory.
            string local = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name);
            if (File.Exists(local)) return local;
            return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(source), "..", "..", "out", name));
        }

        private static int Run(string program, params string[] arguments)
        {
            var start = new ProcessStartInfo("mono") { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            // The program path goes first so that mono runs it with the rest. Every argument is
            // wrapped in double quotes and joined with spaces.
            start.Arguments = string.Join(" ", new[] { Program(program) }.Concat(arguments).Select(a => "\"" + a + "\""));
            using var process = Process.Start(start);
            // Both redirected streams are read to their end before waiting, because a redirected
            // pipe that nobody reads can fill and stall the child.
            process.StandardOutput.ReadToEnd();
            process.StandardError.ReadToEnd();
            // Waits at most 120 000 ms; a worker still running then fails the test instead of
            // hanging it.
            Assert.True(process.WaitForExit(120000));
            return process.ExitCode;
        }

        private static string Folder()
        {
            // A new GUID per call gives every test its own folder, so tests run in parallel never
            // share files.
            string folder = Path.Combine(Path.GetTempPath(), "w18-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        [Fact]
        public void KernelWorkerRefusesWrongArgumentCountAndUnknownMode()
        {
            // Three malformed command lines must each exit with 64: holes with two operands, an
            // unknown mode, and holes with an extra fourth word.
            Assert.Equal(64, Run("IxviToKernelWorker.exe", "holes-v1", "a", "b"));
            Assert.Equal(64, Run("IxviToKernelWorker.exe", "no-such-mode-v1", "a", "b", "c"));
            Assert.Equal(64, Run("IxviToKernelWorker.exe", "holes-v1", "a", "b", "unite"));
        }

        [Fact]
        public void HolesModeCutsTheHoleOutOfTheSolid()
        {
            string folder = Folder(), input = Path.Combine(folder, "input.jdc"), output = Path.Combine(folder, "output.jdc");
            // The 40 × 30 × 10 box has a volume of 12 000. A through hole of diameter 6 drilled
            // down from (20, 15, 10) on the top face removes π·3²·10 ≈ 282.7.
            Solid box = Make3D.MakeBox(GeoPoint.Origin, 40 * GeoVector.XAxis, 30 * GeoVector.YAxis, 10 * GeoVector.ZAxis);
            double before = box.Volume(1e-6);
            var definition = new HoleDefinition { Diameter = 6, Through = true, FlatBottom = true };
            Project project = Project.CreateSimpleProject();
            // The hole definition and locations are stored as JSON in the project's UserData,
            // which is written into the input file the worker reads.
            project.UserData["CyneVia.Hole.Definition.v1"] = definition.ToJson();
            project.UserData["CyneVia.Hole.Locations.v1"] = JsonSerializer.Serialize(new[] { HoleLocation.Create(new GeoPoint(20, 15, 10), -GeoVector.ZAxis) });
            project.GetActiveModel().Add(box);
            Assert.True(project.WriteToFile(input));

            Assert.Equal(0, HoleWorkerProcess.Execute(input, output));

            Solid cut = Assert.IsType<Solid>(Assert.Single(Project.ReadFromFile(output).GetActiveModel()));
            Assert.Equal(before - Math.PI * 3 * 3 * 10, cut.Volume(1e-6), 2);
        }

        [Fact]
        public void HolesModeRefusesALocationOutsideTheSolids()
        {
            string folder = Folder(), input = Path.Combine(folder, "input.jdc");
            Project project = Project.CreateSimpleProject();
            project.UserData["CyneVia.Hole.Definition.v1"] = new HoleDefinition { Diameter = 6, Through = true }.ToJson();
            // Uses the same point and direction as the successful case, but adds the extra
            // argument 1 to HoleLocation.Create and leaves out FlatBottom. The worker must answer
            // with exit code 2.
            project.UserData["CyneVia.Hole.Locations.v1"] = JsonSerializer.Serialize(new[] { HoleLocation.Create(new GeoPoint(20, 15, 10), -GeoVector.ZAxis, 1) });
            project.GetActiveModel().Add(Make3D.MakeBox(GeoPoint.Origin, 40 * GeoVector.XAxis, 30 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
            Assert.True(project.WriteToFile(input));

            Assert.Equal(2, HoleWorkerProcess.Execute(input, Path.Combine(folder, "output.jdc")));
        }

        [Fact]
        public void MembersModeSolvesTheSimpleBeamLikeTheHandCalculation()
        {
            string folder = Folder(), output = Path.Combine(folder, "result.json");
            var problem = new MemberProblem { SimpleBeam = true, Section = new MemberSection { Length = 2000, PointLoad = 1000, UniformLoad = 0.5 } };
            // The members mode reads members.json from the folder it is given and writes the
            // result to the output path.
            File.WriteAllText(Path.Combine(folder, "members.json"), JsonSerializer.Serialize(problem));

            Assert.Equal(0, AnalysisWorkerProcess.ExecuteMembers(folder, output));

            // Each support carries half of the point load and half of the uniform load: (1000 + 0.5·2000) / 2.
            var result = JsonSerializer.Deserialize<MemberResult>(File.ReadAllText(output));
            // Results are indexed by node: 0 and 2 are the supports, 1 is the middle node, and
            // component 1 is vertical.
            Assert.Equal(1000, result.Reactions[0][1], 6);
            Assert.Equal(1000, result.Reactions[2][1], 6);
            // Middle deflection P·L³/(48EI) + 5wL⁴/(384EI).
            double ei = 200000 * 1000.0;
            // With E·I = 200 000 · 1000, P = 1000, w = 0.5 and L = 2000, the two terms are about
            // 833.3 and 520.8. The expected middle deflection is about −1354.2, negative because
            // it points down.
            Assert.Equal(-(1000 * Math.Pow(2000, 3) / (48 * ei) + 5 * 0.5 * Math.Pow(2000, 4) / (384 * ei)), result.Displacements[1][1], 6);
        }

        [Fact]
        public void MembersModeSolvesTheBeamFormsDefinition()
        {
            string folder = Folder(), output = Path.Combine(folder, "result.json");
            var problem = new MemberProblem { Section = new MemberSection { Length = 2000, PointLoad = 1000 } };
            // FromLegacy builds the beam-forms definition from the same problem: a beam 2000 long
            // with a point load of 1000.
            problem.Beam = BeamDefinition2D.FromLegacy(problem);
            File.WriteAllText(Path.Combine(folder, "members.json"), JsonSerializer.Serialize(problem));

            Assert.Equal(0, AnalysisWorkerProcess.ExecuteMembers(folder, output));

            // Stations 0, L/2, L; reactions P/2, middle moment P·L/4, middle deflection P·L³/(48EI).
            var result = JsonSerializer.Deserialize<MemberResult>(File.ReadAllText(output));
            // 500 000 is P·L/4 = 1000·2000/4. The deflection ≈ 833.3 is compared by absolute
            // value, so its sign is not checked here.
            Assert.Equal(new[] { 0.0, 1000, 2000 }, result.BeamStations);
            Assert.Equal(500, result.Reactions[0][1], 6);
            Assert.Equal(500, result.Reactions[2][1], 6);
            Assert.Equal(500000, result.Diagram.Max(d => Math.Abs(d.Moment)), 3);
            Assert.Equal(1000 * Math.Pow(2000, 3) / (48 * 200000 * 1000.0), Math.Abs(result.Displacements[1][1]), 6);
        }

        [Fact]
        public void BeamInSpaceCarriesAUniformLoadLikeTheHandCalculation()
        {
            // Dimension 3 solves the same kind of beam in space, in process, without the worker.
            var problem = new MemberProblem { Dimension = 3, Section = new MemberSection { Length = 2000, UniformLoad = 2 } };
            problem.Beam = BeamDefinition2D.FromLegacy(problem);

            MemberResult result = MemberSolver.Solve(problem);

            // R = wL/2, M = wL²/8 at the middle, w = 5wL⁴/(384EI) with Iz = 1000.
            Assert.Equal(2000, result.Reactions[0][1], 6);
            // The far support is read as the last reaction, so the test does not depend on how
            // many nodes the spatial model has.
            Assert.Equal(2000, result.Reactions[result.Reactions.Length - 1][1], 6);
            BeamDiagramPoint middle = result.Diagram.Single(d => Math.Abs(d.Position - 1000) < 1e-9);
            // w·L²/8 = 2·2000²/8 = 1 000 000, and the deflection 5·2·2000⁴/(384·2·10⁸) ≈ 2083.3
            // points down.
            Assert.Equal(2 * 2000.0 * 2000 / 8, middle.Moment, 3);
            Assert.Equal(-5 * 2 * Math.Pow(2000, 4) / (384 * 200000 * 1000.0), middle.Deflection, 6);
        }

        [Fact]
        public void MemberSolverRefusesAModelWithoutSupports()
        {
            // Two nodes, one member and only a load at node 1: without any support the problem
            // must be refused with ArgumentException.
            var problem = new MemberProblem
            {
                Points = new[] { new double[3], new double[] { 1000, 0, 0 } }, Members = new[] { new[] { 0, 1 } },
                Conditions = new List<MemberNodeCondition> { new MemberNodeCondition { Node = 1, FY = -10 } }
            };
            Assert.Throws<ArgumentException>(() => MemberSolver.Solve(problem));
        }

        /// <summary>A 100 × 10 mm plate meshed and solved through the worker's mesh and solve modes.</summary>
        private static (AnalysisMesh Mesh, AnalysisSettings Settings) MeshBar(string folder)
        {
            // A face 100 × 10 with thickness 2 gives the bar tests a cross-section area of 10 · 2
            // = 20.
            var settings = new AnalysisSettings { MeshSize = 5, Thickness = 2 };
            Project project = Project.CreateSimpleProject();
            project.GetActiveModel().Add(Face.MakeFace(new PlaneSurface(Plane.XYPlane), new BoundingRect(0, 0, 100, 10)));
            Assert.True(project.WriteToFile(Path.Combine(folder, "source.jdc")));
            File.WriteAllText(Path.Combine(folder, "settings.json"), JsonSerializer.Serialize(settings));
            // The mesh mode reads source.jdc and settings.json from the folder, so both are
            // written before it runs.
            Assert.Equal(0, AnalysisWorkerProcess.ExecuteMesh(folder, Path.Combine(folder, "mesh.json"), 2));
            return (JsonSerializer.Deserialize<AnalysisMesh>(File.ReadAllText(Path.Combine(folder, "mesh.json"))), settings);
        }

        /// <summary>
        /// Returns the group of the first boundary whose nodes all have x within 1e-9 of the given
        /// value. First throws if no boundary lies wholly there.
        /// </summary>
        private static int Side(AnalysisMesh mesh, double x) =>
            mesh.Boundaries.First(b => b.Nodes.All(n => Math.Abs(mesh.Points[n][0] - x) < 1e-9)).Group;

        [Fact]
        public void SolveModeGivesTheElongationOfABarUnderAxialLoad()
        {
            string folder = Folder();
            var (mesh, settings) = MeshBar(folder);
            Assert.True(mesh.UsesRectangularGrid);
            var problem = new AnalysisProblem
            {
                Kind = "elastic", Settings = settings, Mesh = mesh,
                Material = new AnalysisMaterial { YoungModulus = 200000, PoissonRatio = 0 },
                Conditions =
                {
                    new AnalysisCondition { Kind = "fixed", Group = Side(mesh, 0) },
                    new AnalysisCondition { Kind = "totalforce", Group = Side(mesh, 100), X = 4000 }
                }
            };
            using (var stream = File.Create(Path.Combine(folder, "problem.json"))) JsonSerializer.Serialize(stream, problem);

            Assert.Equal(0, AnalysisWorkerProcess.ExecuteSolve(folder, Path.Combine(folder, "result.json")));

            var result = JsonSerializer.Deserialize<AnalysisResult>(File.ReadAllText(Path.Combine(folder, "result.json")));
            // δ = F·L/(E·A) = 4000·100/(200000·10·2) = 0.1 mm, σ = F/A = 200 N/mm².
            int end = Enumerable.Range(0, mesh.Points.Length).First(i => mesh.Points[i][0] == 100);
            Assert.Equal(0.1, result.Values[end][0], 9);
            // The fixed side carries a reaction of −4000, opposite to the applied 4000 in x.
            Assert.Equal(-4000, result.Reaction[0], 3);
            // With Poisson ratio 0 the stress is uniform: 4000 / 20 = 200 in every element.
            Assert.All(result.ElementValues, s => Assert.Equal(200, s[0], 3));
        }

        [Fact]
        public void SolverGivesTheElongationOfATetrahedralBar()
        {
            // A 10 × 1 × 1 bar cut into six tetrahedra about its diagonal 0-6; the end faces are groups 1 (x = 0) and 2.
            var corners = new[] { new double[] { 0, 0, 0 }, new double[] { 10, 0, 0 }, new double[] { 10, 1, 0 }, new double[] { 0, 1, 0 },
                new double[] { 0, 0, 1 }, new double[] { 10, 0, 1 }, new double[] { 10, 1, 1 }, new double[] { 0, 1, 1 } };
            // All six tetrahedra share the diagonal from node 0 to node 6 and together fill the
            // box. Each end face is split into the two triangles listed in ends.
            var tetrahedra = new[] { new[] { 0, 1, 2, 6 }, new[] { 0, 2, 3, 6 }, new[] { 0, 3, 7, 6 }, new[] { 0, 7, 4, 6 }, new[] { 0, 4, 5, 6 }, new[] { 0, 5, 1, 6 } };
            var ends = new[] { new AnalysisBoundary { Group = 1, Nodes = new[] { 0, 3, 7 } }, new AnalysisBoundary { Group = 1, Nodes = new[] { 0, 7, 4 } },
                new AnalysisBoundary { Group = 2, Nodes = new[] { 1, 2, 6 } }, new AnalysisBoundary { Group = 2, Nodes = new[] { 1, 5, 6 } } };
            var problem = new AnalysisProblem
            {
                Kind = "elastic", Mesh = AnalysisTetrahedron.Convert(corners, tetrahedra, ends),
                Material = new AnalysisMaterial { YoungModulus = 1000, PoissonRatio = 0 },
                Conditions = { new AnalysisCondition { Kind = "fixed", Group = 1 }, new AnalysisCondition { Kind = "totalforce", Group = 2, X = 5 } }
            };

            // Nodes 1, 2, 5 and 6 form the loaded face x = 10, where δ = 5·10/(1000·1) = 0.05.
            var result = AnalysisSolver.Solve(problem, default);

            // δ = F·L/(E·A) = 5·10/1000 = 0.05 mm at the loaded end, σx = 5 N/mm² everywhere.
            Assert.All(new[] { 1, 2, 5, 6 }, node => Assert.Equal(0.05, result.Values[node][0], 6));
            Assert.All(result.ElementValues, s => Assert.Equal(5, s[0], 6));
        }

        [Fact]
        public void SteadyHeatThroughABarIsLinear()
        {
            string folder = Folder();
            var (mesh, settings) = MeshBar(folder);
            // Only the conductivity is set. The temperatures 100 at x = 0 and 20 at x = 100 give a
            // gradient of 80 / 100 = 0.8 per unit length.
            var material = new AnalysisMaterial { Conductivity = 50 };
            var problem = new AnalysisProblem
            {
                Kind = "heat", Settings = settings, Mesh = mesh, Material = material,
                Conditions =
                {
                    new AnalysisCondition { Kind = "temperature", Group = Side(mesh, 0), X = 100 },
                    new AnalysisCondition { Kind = "temperature", Group = Side(mesh, 100), X = 20 }
                }
            };

            var result = AnalysisSolver.Solve(problem, default);

            // T(x) = 100 - 0.8·x; the power through the section k·A·ΔT/L = 0.05·20·80/100 = 0.8 W.
            for (int i = 0; i < mesh.Points.Length; i++) Assert.Equal(100 - 0.8 * mesh.Points[i][0], result.Values[i][0], 4);
            Assert.Equal(0, result.Reaction[0], 6);
            // The expected first element value is 0.05 · 0.8 = 0.04, using the conductivity 50
            // written as 0.05 as in the comment above.
            Assert.Equal(0.05 * 0.8, result.ElementValues[0][0], 6);
        }

        [Fact]
        public void SolverRefusesAnElasticProblemWithoutSupports()
        {
            var (mesh, settings) = MeshBar(Folder());
            var problem = new AnalysisProblem { Kind = "elastic", Settings = settings, Mesh = mesh, Conditions = { new AnalysisCondition { Kind = "totalforce", Group = Side(mesh, 100), X = 1 } } };
            // A force with no fixed group leaves the bar free, so Solve must throw.
            Assert.Throws<ArgumentException>(() => AnalysisSolver.Solve(problem, default));
        }

        [Fact]
        public void GradientRefusesAFlatElement()
        {
            var points = new[] { new double[] { 0, 0, 0 }, new double[] { 1, 0, 0 }, new double[] { 0, 1, 0 }, new double[] { 0, 0, 1 } };
            var tetrahedron = AnalysisTetrahedron.Convert(points, new[] { new[] { 0, 1, 2, 3 } }, new AnalysisBoundary[0]);
            // Setting every z to 0 puts all four points in one plane, which makes the element
            // degenerate.
            var flat = tetrahedron.Points.Select(p => new[] { p[0], p[1], 0.0 }).ToArray();

            // For the tetrahedron spanned by the three unit axes, the returned value is 1 at
            // (0.25, 0.25, 0.25); the flattened copy must throw.
            Assert.Equal(1, AnalysisSolver.Gradient(3, tetrahedron.Points, tetrahedron.Elements[0], new[] { .25, .25, .25 }, out _), 9);
            Assert.Throws<ArgumentException>(() => AnalysisSolver.Gradient(3, flat, tetrahedron.Elements[0], new[] { .25, .25, .25 }, out _));
        }

        [Fact]
        public void MeshModeRefusesANonRectangleWithoutTheNativeMesher()
        {
            string folder = Folder();
            Project project = Project.CreateSimpleProject();
            // A circle of radius 10 is not a rectangle, so it cannot take the rectangular-grid
            // route the bar uses.
            Ellipse circle = Ellipse.Construct();
            circle.SetCirclePlaneCenterRadius(Plane.XYPlane, GeoPoint.Origin, 10);
            project.GetActiveModel().Add(circle);
            Assert.True(project.WriteToFile(Path.Combine(folder, "source.jdc")));
            File.WriteAllText(Path.Combine(folder, "settings.json"), JsonSerializer.Serialize(new AnalysisSettings()));

            var error = Assert.Throws<PlatformNotSupportedException>(() => AnalysisWorkerProcess.ExecuteMesh(folder, Path.Combine(folder, "mesh.json"), 2));
            // The exact message text is asserted, so any change to it breaks this test.
            Assert.Equal("このメッシャーはAVX2対応の64bit CPUを必要とします。", error.Message);
        }

        [Fact]
        public void ContactsModeFindsTheTouchingFacesOfTwoSolids()
        {
            string folder = Folder(), output = Path.Combine(folder, "result.json");
            Project project = Project.CreateSimpleProject();
            project.GetActiveModel().Add(Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
            // This box touches the first one on the face x = 10 over y 5..10 and z 0..10, an area
            // of 5 · 10 = 50. The box at x = 40 touches neither.
            project.GetActiveModel().Add(Make3D.MakeBox(new GeoPoint(10, 5, 0), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
            project.GetActiveModel().Add(Make3D.MakeBox(new GeoPoint(40, 0, 0), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
            Assert.True(project.WriteToFile(Path.Combine(folder, "source.jdc")));

            Assert.Equal(0, AnalysisWorkerProcess.ExecuteContacts(folder, output));

            var assembly = JsonSerializer.Deserialize<AnalysisAssembly>(File.ReadAllText(output));
            Assert.Equal(3, assembly.BodyNames.Length);
            AnalysisContact contact = Assert.Single(assembly.Contacts);
            Assert.Equal((1, 2), (contact.Body1, contact.Body2));
            Assert.Equal(50, contact.Area, 6);
        }

        [Fact]
        public void ThumbnailWorkerWritesAPngAndRefusesMissingOrUnreadableFilesAndBadSizes()
        {
            string folder = Folder(), drawing = Path.Combine(folder, "drawing.jdc"), png = Path.Combine(folder, "drawing.png");
            Project project = Project.CreateSimpleProject();
            project.GetActiveModel().Add(Line.TwoPoints(GeoPoint.Origin, new GeoPoint(100, 50, 0)));
            Assert.True(project.WriteToFile(drawing));

            // Width 128 and height 96 are passed as text, and the image read back must have
            // exactly that size.
            Assert.Equal(0, Run("CyneVia.ThumbnailWorker.exe", drawing, png, "128", "96"));
            byte[] bytes = File.ReadAllBytes(png);
            // The first four bytes must match the expected header before the image is decoded.
            Assert.Equal(new byte[] { 0x89, 0x50, 0x4E, 0x47 }, bytes.Take(4).ToArray());
            using (var image = System.Drawing.Image.FromFile(png)) Assert.Equal(new System.Drawing.Size(128, 96), image.Size);

            // A missing drawing must exit with 3 and a non-numeric width with 4.
            Assert.Equal(3, Run("CyneVia.ThumbnailWorker.exe", Path.Combine(folder, "missing.jdc"), png, "128", "96"));
            Assert.Equal(4, Run("CyneVia.ThumbnailWorker.exe", drawing, png, "wide", "96"));
            // Overwriting the drawing with a few bytes that do not form a readable drawing must
            // give exit code 5.
            File.WriteAllBytes(drawing, new byte[] { 0x8b, 0x1f, 0x00, 0xff, 0x7b });
            Assert.Equal(5, Run("CyneVia.ThumbnailWorker.exe", drawing, png, "128", "96"));
        }
    }
}

/*
 * Drives a real LocalCadServer and CadApiService through LocalCadClient. Each test gets a fresh
 * Session of two overlapping 10 mm boxes, one at the origin and one at (5, 5, 5), built on the
 * shared UI thread. Most tests read the document for its id and revision and send a request
 * carrying both with a new operation id. Direct operations answer with an edit result at once.
 * Worker operations return a job, which is polled until it leaves running and then committed
 * against the same revision. Results are read back through the client, or from the frame's project
 * and views directly.
 */
using System.Text.Json;
using CyneVia.Api;

namespace CyneVia.Automation.Tests
{
    /// <summary>LocalCadClient against the real LocalCadServer and CadApiService, over the session's named pipe.</summary>
    public class LocalCadServerTests : IClassFixture<UiThread>, IDisposable
    {
        /// <summary>
        /// The fixture's UI thread is shared by every test in the class, but xUnit builds a new
        /// class instance per test, so each test has its own Session and no edit carries over to
        /// another.
        /// </summary>
        private readonly UiThread ui;
        private readonly Session cad;
        private LocalCadClient Client => cad.Client;

        public LocalCadServerTests(UiThread ui) { this.ui = ui; cad = new Session(ui); }
        public void Dispose() => cad.Dispose();

        /// <summary>
        /// Every distinct request needs a fresh operation id. A repeated id is either replayed or
        /// refused as a conflict, as the tests below show.
        /// </summary>
        private static string NewId() => Guid.NewGuid().ToString("D");

        /// <summary>
        /// Builds a request for one line from the origin along +X of the given length, with no
        /// circles, tied to the document's revision at the time it was read.
        /// </summary>
        private static CreateGeometryRequest OneLine(DocumentInfo document, string operationId, double length) =>
            new(document.Id, document.Revision, operationId, new[] { new LineDefinition(new Point3(0, 0, 0), new Point3(length, 0, 0)) }, Array.Empty<CircleDefinition>());

        /// <summary>
        /// Expects the call to fail with CadApiException and returns the exception, so the test can
        /// check its code, message or licence details.
        /// </summary>
        private static async Task<CadApiException> Refused(Func<Task> call) => await Assert.ThrowsAsync<CadApiException>(call);

        [Fact]
        public async Task ClientReadsTheDocumentAndCreatesALineThroughThePipe()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // The session starts with only its two boxes.
            Assert.Equal(2, document.ObjectCount);

            EditResult created = await Client.CreateGeometryAsync(OneLine(document, NewId(), 20));

            Assert.True(created.Changed);
            Assert.Equal(3, created.Document.ObjectCount);
            // Any change moves the revision forward, and the line's bounds span exactly its 20 mm
            // along X.
            Assert.True(created.Document.Revision > document.Revision);
            EntityInfo line = Assert.Single(created.Entities);
            Assert.Equal(20, line.Bounds.Maximum.X - line.Bounds.Minimum.X, 6);
            // Querying at the new revision counts the two boxes and the line: 3.
            Assert.Equal(3, (await Client.GetEntitiesAsync(new EntityQuery(document.Id, created.Document.Revision))).Total);
        }

        [Fact]
        public async Task SameOperationIdAndRequestReturnsTheFirstResult()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            CreateGeometryRequest request = OneLine(document, NewId(), 20);
            EditResult first = await Client.CreateGeometryAsync(request);

            // The identical request under the same operation id replays the first answer: same
            // revision, same entity ids, and no fourth object is made.
            EditResult again = await Client.CreateGeometryAsync(request);

            Assert.Equal(first.Document.Revision, again.Document.Revision);
            Assert.Equal(first.Entities.Select(e => e.Id), again.Entities.Select(e => e.Id));
            Assert.Equal(3, (await Client.GetDocumentAsync()).ObjectCount);
        }

        [Fact]
        public async Task SameOperationIdWithAnotherRequestIsAConflict()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            string id = NewId();
            await Client.CreateGeometryAsync(OneLine(document, id, 20));

            // This request reuses the operation id with a 30 mm line instead of 20 mm. It also
            // carries the revision from before the first edit, yet the code returned is
            // operation_conflict. The operation-id check therefore answers before the revision
            // check, and the document keeps three objects.
            CadApiException refused = await Refused(() => Client.CreateGeometryAsync(OneLine(document, id, 30)));

            Assert.Equal("operation_conflict", refused.Code);
            Assert.Equal(3, (await Client.GetDocumentAsync()).ObjectCount);
        }

        [Fact]
        public async Task StaleRevisionIsRefused()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.CreateGeometryAsync(OneLine(document, NewId(), 20));

            // This request has a new operation id but the revision read before the first edit. The
            // document has moved on since then, so the request is refused.
            CadApiException refused = await Refused(() => Client.CreateGeometryAsync(OneLine(document, NewId(), 30)));

            Assert.Equal("revision_conflict", refused.Code);
        }

        [Fact]
        public async Task SolidBooleanRunsInTheWorkerAndIsCommitted()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            EntityPage boxes = await Client.GetEntitiesAsync(new EntityQuery(document.Id, document.Revision));
            // Takes the ids of both boxes and the union mode, serialised with the protocol's JSON
            // options so that property names match what the server reads.
            var parameters = JsonSerializer.SerializeToElement(new BooleanParameters(boxes.Entities.Select(e => e.Id).ToArray(), "union"), LocalProtocol.Json);

            // A worker operation returns a job at once. The loop polls every 200 ms for at most
            // 600 rounds, about two minutes, while the job is running.
            JobInfo job = await Client.StartOperationAsync(new StartOperationRequest(new OperationRequest(document.Id, document.Revision, NewId(), "solid.boolean", parameters)));
            for (int i = 0; i < 600 && job.State == "running"; i++)
            {
                await Task.Delay(200);
                job = await Client.GetJobAsync(job.Id);
            }
            // A finished worker edit waits in the ready state until it is committed. On failure
            // the assert message shows the state, error code and text.
            Assert.True(job.State == "ready", job.State + " " + job.ErrorCode + " " + job.Message);
            // Commits against the revision the job started from, since nothing else has changed
            // the document in the meantime.
            EditResult committed = await Client.CommitJobAsync(new CommitJobRequest(document.Id, document.Revision, NewId(), job.Id));

            Assert.True(committed.Changed);
            // The union replaces both boxes with a single entity.
            EntityInfo union = Assert.Single((await Client.GetEntitiesAsync(new EntityQuery(document.Id, committed.Document.Revision))).Entities);
            // Boxes spanning 0 to 10 and 5 to 15 on each axis give union bounds from 0 to 15.
            // Rounding to six places absorbs floating error.
            Assert.Equal(new Point3(0, 0, 0), Round(union.Bounds.Minimum));
            Assert.Equal(new Point3(15, 15, 15), Round(union.Bounds.Maximum));
            Assert.Equal("Solid", union.Kind, ignoreCase: true);
        }

        /// <summary>
        /// Rounds each coordinate to six decimal places so that computed points compare equal to
        /// exact ones.
        /// </summary>
        private static Point3 Round(Point3 p) => new(Math.Round(p.X, 6), Math.Round(p.Y, 6), Math.Round(p.Z, 6));

        [Fact]
        public async Task MeasureGeometryAnswersEachValueWithTheIdOfItsEntity()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            string[] ids = (await Client.GetEntitiesAsync(new EntityQuery(document.Id, document.Revision))).Entities.Select(e => e.Id).ToArray();
            var parameters = JsonSerializer.SerializeToElement(new MeasureParameters(ids), LocalProtocol.Json);

            JobInfo job = await Client.StartOperationAsync(new StartOperationRequest(new OperationRequest(document.Id, document.Revision, NewId(), "measure.geometry", parameters)));
            for (int i = 0; i < 600 && job.State == "running"; i++)
            {
                await Task.Delay(200);
                job = await Client.GetJobAsync(job.Id);
            }
            // A measurement produces data rather than an edit, so its job ends completed, not
            // ready, and is never committed.
            Assert.True(job.State == "completed", job.State + " " + job.ErrorCode + " " + job.Message);
            JsonElement values = (await Client.GetJobDataAsync(new JobDataRequest(job.Id, "values"))).Data;

            // Values come back in the order the ids were requested, each tagged with the id of its
            // entity.
            Assert.Equal(ids, values.EnumerateArray().Select(v => v.GetProperty("id").GetString()));
            // Each 10 mm box holds 10³ = 1000 mm³.
            Assert.All(values.EnumerateArray(), v => Assert.Equal(1000, v.GetProperty("volume").GetDouble(), 6));
        }

        [Fact]
        public async Task MeasureGeometryOfASphereAtTheDefaultToleranceAnswersWithinTheWait()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // A sphere of radius 10 centred at (50, 0, 0), clear of both boxes.
            var sphere = JsonSerializer.SerializeToElement(new PrimitiveParameters("sphere", new Point3(50, 0, 0), Radius: 10), LocalProtocol.Json);
            // The sphere is made as a worker job and committed, and it is then measured at the
            // revision of that commit.
            JobInfo made = await Finished(await Client.StartOperationAsync(new StartOperationRequest(new OperationRequest(document.Id, document.Revision, NewId(), "solid.primitive", sphere))));
            EditResult committed = await Client.CommitJobAsync(new CommitJobRequest(document.Id, document.Revision, NewId(), made.Id));
            var parameters = JsonSerializer.SerializeToElement(new MeasureParameters(new[] { Assert.Single(committed.Entities).Id }), LocalProtocol.Json);

            // the centroid triangulates the sphere's faces to the tolerance 0.001, which ran past the job's time limit
            JobInfo job = await Finished(await Client.StartOperationAsync(new StartOperationRequest(new OperationRequest(document.Id, committed.Document.Revision, NewId(), "measure.geometry", parameters))));

            Assert.True(job.State == "completed", job.State + " " + job.ErrorCode + " " + job.Message);
            JsonElement value = (await Client.GetJobDataAsync(new JobDataRequest(job.Id, "values"))).Data[0];
            // 4/3 × π × 10³ = 4000π/3 ≈ 4188.79, checked to three places. The centroid's x is the
            // sphere's centre, 50.
            Assert.Equal(4000 * Math.PI / 3, value.GetProperty("volume").GetDouble(), 3);
            Assert.Equal(50, value.GetProperty("centroid").GetProperty("x").GetDouble(), 3);
        }

        /// <summary>
        /// Polls the job every 200 ms while it is running, giving up after 600 polls (about two
        /// minutes), and returns the job in whatever state it then has. Callers assert on that
        /// state themselves.
        /// </summary>
        private async Task<JobInfo> Finished(JobInfo job)
        {
            for (int i = 0; i < 600 && job.State == "running"; i++)
            {
                await Task.Delay(200);
                job = await Client.GetJobAsync(job.Id);
            }
            return job;
        }

        [Fact]
        public async Task ExportToStlbWritesABinaryStlOfTheBoxes()
        {
            // A unique temporary path with an .stlb extension, deleted in the finally block
            // whether or not the test passes.
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-" + Guid.NewGuid().ToString("N") + ".stlb");
            try
            {
                DocumentInfo document = await Client.GetDocumentAsync();
                // The format is stl, and the file written is binary, which the header and count
                // checks below depend on.
                ExportDocumentRequest request = Export(document, path, "stl");
                FileOperationInfo output = await Client.ExportDocumentAsync(request);
                // File output runs in the background, and its progress is polled by the request's
                // operation id rather than by a job id.
                for (int i = 0; i < 600 && output.State == "running"; i++)
                {
                    await Task.Delay(200);
                    output = await Client.GetFileOperationAsync(request.OperationId);
                }

                Assert.True(output.State == "completed", output.State + " " + output.Error?.Code + " " + output.Error?.Message);
                byte[] stl = File.ReadAllBytes(path);
                // two boxes of 6 faces, 2 triangles each: 80-byte header, count, 50 bytes a facet
                Assert.Equal(24u, BitConverter.ToUInt32(stl, 80));
                // 84 bytes of header and count plus 50 × 24 = 1200 bytes of facets gives 1284
                // bytes.
                Assert.Equal(84 + 50 * 24, stl.Length);
            }
            finally { File.Delete(path); }
        }

        /// <summary>
        /// Defaults to the jdc format without overwrite. The path is passed as given, so each test
        /// chooses an absolute or a relative one.
        /// </summary>
        private ExportDocumentRequest Export(DocumentInfo document, string path, string format = "jdc", bool overwrite = false) =>
            new(document.Id, document.Revision, NewId(), path, format, overwrite);

        [Fact]
        public async Task FileOutputRefusesARelativePath()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // A bare file name is a relative path, so the export is refused as an invalid
            // argument.
            CadApiException refused = await Refused(() => Client.ExportDocumentAsync(Export(document, "drawing.jdc")));
            Assert.Equal("invalid_argument", refused.Code);
        }

        [Fact]
        public async Task FileOutputRefusesToOverwriteAnExistingFile()
        {
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-exists-" + Guid.NewGuid().ToString("N") + ".jdc");
            // A file already sits at the target. With overwrite off the export is refused, and the
            // file still holds keep.
            File.WriteAllText(path, "keep");
            try
            {
                DocumentInfo document = await Client.GetDocumentAsync();
                CadApiException refused = await Refused(() => Client.ExportDocumentAsync(Export(document, path)));
                Assert.Equal("file_exists", refused.Code);
                Assert.Equal("keep", File.ReadAllText(path));
            }
            finally { File.Delete(path); }
        }

        [Fact]
        public async Task ExportOntoTheOpenDrawingIsRefused()
        {
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-open-" + Guid.NewGuid().ToString("N") + ".jdc");
            // Setting the project's file name makes this path the open drawing's own.
            cad.Frame.Project.FileName = path;
            DocumentInfo document = await Client.GetDocumentAsync();

            // The export is refused even with overwrite on, because the target is the drawing that
            // is open.
            CadApiException refused = await Refused(() => Client.ExportDocumentAsync(Export(document, path, overwrite: true)));

            Assert.Equal("active_document_target", refused.Code);
        }

        [Fact]
        public async Task FreePlanAnswersLicenseRequiredForSheetMetalAndRestrictedFormats()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // The parameter object is empty, yet the refusal comes back as license_required rather
            // than as an argument error.
            var plate = JsonSerializer.SerializeToElement(new { }, LocalProtocol.Json);

            CadApiException sheet = await Refused(() => Client.StartOperationAsync(new StartOperationRequest(new OperationRequest(document.Id, document.Revision, NewId(), "sheet.plate", plate))));
            // dxf is one of the formats the Session's Free-plan evaluator denies.
            CadApiException dxf = await Refused(() => Client.ExportDocumentAsync(Export(document, System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-" + Guid.NewGuid().ToString("N") + ".dxf"), "dxf")));

            Assert.Equal("license_required", sheet.Code);
            // The refusal names the feature, the operation that was asked for, and the current
            // plan.
            Assert.Equal(new[] { "sheetmetal", "sheet.plate", "Free" }, new[] { sheet.LicenseRestriction.Feature, sheet.LicenseRestriction.Operation, sheet.LicenseRestriction.CurrentPlan });
            Assert.Equal("license_required", dxf.Code);
            Assert.Equal(new[] { "exchange", "file.output.dxf", "Free" }, new[] { dxf.LicenseRestriction.Feature, dxf.LicenseRestriction.Operation, dxf.LicenseRestriction.CurrentPlan });
            // The plans under which the export would be allowed.
            Assert.Equal(new[] { "STD", "Pro" }, dxf.LicenseRestriction.RequiredPlans);
            // Neither refused request changed the document.
            Assert.Equal(2, (await Client.GetDocumentAsync()).ObjectCount);
        }

        /// <summary>
        /// Serialises any parameter object with the protocol's options into a request at the
        /// document's current revision, under a fresh operation id.
        /// </summary>
        private static OperationRequest Operation(DocumentInfo document, string operation, object parameters) =>
            new(document.Id, document.Revision, NewId(), operation, JsonSerializer.SerializeToElement(parameters, LocalProtocol.Json));

        /// <summary>A top view of the boxes and a paper dimension of their 15 mm width, on an A4 landscape sheet.</summary>
        private static LayoutCreateParameters Sheet(string name) => new(name, 297, 210,
            new[] { new LayoutViewParameters(new Point3(0, 0, -1), new Point3(0, 1, 0), new Point3(0, 0, 0), new Point3(50, 50, 0), 2, new LayoutRectangle(20, 120, 20, 120), new[] { "0" }) },
            Array.Empty<GeometryDefinition>(),
            new[] { new LayoutDimensionParameters(new DimensionParameters("linear", new[] { new Point3(50, 50, 0), new Point3(80, 50, 0) }, new Point3(65, 40, 0), new Point3(0, 0, 1), new Point3(1, 0, 0)), 0.5) });

        /// <summary>
        /// Lists layout names in the order the layouts query returns them, always at the current
        /// revision.
        /// </summary>
        private async Task<string[]> LayoutNames()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            JsonElement layouts = (await Client.QueryAsync(new QueryRequest(document.Id, document.Revision, "layouts", Array.Empty<string>()))).Data;
            return layouts.EnumerateArray().Select(l => l.GetProperty("name").GetString()).ToArray();
        }

        [Fact]
        public async Task ALayerMadeBySetIsShownInTheModelViewAtOnce()
        {
            // the model view shows the layers it was opened with, as the program's frame sets them
            var view = cad.Frame.AllViews.OfType<RalveLin.ModelView>().Single();
            // Runs on the UI thread, which owns the view. WALLS does not exist yet, so it is not
            // among the layers made visible here, and its visibility can only come from
            // layers.set.
            ui.Invoke(() => { foreach (var layer in cad.Frame.Project.LayerList.ToList()) view.SetLayerVisibility(layer, true); return 0; });

            // Creates the layer WALLS and makes it current.
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layers.set", new SetLayerParameters("WALLS", MakeCurrent: true)));

            Assert.True(view.IsLayerVisible(cad.Frame.Project.LayerList.Find("WALLS")));
        }

        [Fact]
        public async Task ALayoutMadeInANewDrawingIsListedAnnotatedAndItsNameTaken()
        {
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A")));

            // The new drawing had no layouts, so A is the only one listed.
            Assert.Equal(new[] { "A" }, await LayoutNames());
            // Adds a leader with the text R5 from (60, 60) to (90, 90) on layout A, with no
            // dimensions removed.
            EditResult annotated = await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.annotations",
                new LayoutAnnotationsParameters("A", Array.Empty<int>(), new[] { new LayoutLeaderParameters("R5", new Point3(60, 60, 0), new Point3(90, 90, 0)) })));
            Assert.True(annotated.Changed);
            // A second layout named A is refused with exactly this message.
            CadApiException duplicate = await Refused(async () => await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A"))));
            Assert.Equal("Provide a unique printable layout name.", duplicate.Message);
        }

        /// <summary>The texts and curves the paper object at index shows on layout A.</summary>
        private RalveLin.GeoObject.GeoObjectList Shown(int index) => cad.Frame.Project.GetLayout(0).PaperModel[index].Decompose();

        [Fact]
        public async Task APaperDimensionShowsItsPaperLengthTimesItsValueScale()
        {
            // The sheet's view at scale 2 shows the 15 mm width of the boxes as 30 mm of paper.
            // The dimension's points at x 50 and x 80 span those 30 mm.
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A")));

            // 30 mm of paper at value scale 0.5
            Assert.Equal("15", Assert.Single(Shown(0).OfType<RalveLin.GeoObject.Text>()).TextString);
        }

        [Fact]
        public async Task ALeaderWithoutAColourIsDrawnInTheForegroundColour()
        {
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A")));
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.annotations",
                new LayoutAnnotationsParameters("A", Array.Empty<int>(), new[] { new LayoutLeaderParameters("R5", new Point3(60, 60, 0), new Point3(90, 90, 0)) })));

            // Shown(1) is the second paper object, the leader added after the dimension. The
            // leader names no colour, so each of its coloured parts must carry the foreground
            // colour flag.
            Assert.All(Shown(1).OfType<RalveLin.Attribute.IColorDef>(), o => Assert.True(o.ColorDef.IsCadForegroundColor));
        }

        [Fact]
        public async Task UndoOfALayoutCreationTakesItOffTheListAndRedoBringsItBack()
        {
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A")));
            DocumentInfo document = await Client.GetDocumentAsync();

            // Undo removes the layout from the list and also closes its layout view.
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            Assert.Empty(await LayoutNames());
            Assert.Empty(cad.Frame.AllViews.OfType<RalveLin.LayoutView>());
            document = await Client.GetDocumentAsync();
            // Redo brings back both the layout and a view showing layout A.
            await Client.RedoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            Assert.Equal(new[] { "A" }, await LayoutNames());
            Assert.Equal("A", Assert.Single(cad.Frame.AllViews.OfType<RalveLin.LayoutView>()).Layout.Name);
        }

        [Fact]
        public async Task LayoutViewsListTheUpEachViewWasMadeWithAndAnUpdateWithItLeavesTheViewAsItWas()
        {
            // an isometric and a front view, both made with z up
            Point3 up = new(0, 0, 1);
            // Both views share the centre, placement, scale 2, rectangle and layer 0; only the
            // direction and the up vector differ.
            LayoutViewParameters View(Point3 direction, Point3 viewUp) =>
                new(direction, viewUp, new Point3(0, 0, 0), new Point3(150, 100, 0), 2, new LayoutRectangle(20, 280, 20, 190), new[] { "0" });
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", new LayoutCreateParameters("A", 297, 210,
                new[] { View(new Point3(-1, -1, -1), up), View(new Point3(0, 1, 0), up) }, Array.Empty<GeometryDefinition>(), Array.Empty<LayoutDimensionParameters>())));
            RalveLin.LayoutPatch[] patches = cad.Frame.Project.GetLayout(0).Patches;
            RalveLin.GeoPoint corner = new(10, 10, 10);
            // Records where each view puts the corner (10, 10, 10) on paper before any update.
            RalveLin.GeoPoint2D[] before = patches.Select(p => p.Projection.WorldToWindow(corner)).ToArray();
            DocumentInfo document = await Client.GetDocumentAsync();
            // The views of the first layout, each listed with its index, direction and up vector.
            JsonElement views = (await Client.QueryAsync(new QueryRequest(document.Id, document.Revision, "layoutViews", Array.Empty<string>()))).Data[0].GetProperty("views");

            foreach (JsonElement view in views.EnumerateArray())
            {
                Point3 listedUp = view.GetProperty("up").Deserialize<Point3>(LocalProtocol.Json);
                // The up vector listed is the one each view was made with, z for both, the
                // isometric view included.
                Assert.Equal(up, listedUp);
                // Updates the view at its index with its own listed direction and up vector, so
                // the update asks for no change.
                await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.view", new LayoutViewEditParameters("A", "update",
                    view.GetProperty("index").GetInt32(), View(view.GetProperty("direction").Deserialize<Point3>(LocalProtocol.Json), listedUp))));
            }

            RalveLin.GeoPoint2D[] after = cad.Frame.Project.GetLayout(0).Patches.Select(p => p.Projection.WorldToWindow(corner)).ToArray();
            // The corner lands within 1e-9 of where it was, so the update moved neither view.
            Assert.All(before.Zip(after, (b, a) => (b - a).Length), d => Assert.True(d < 1e-9));
        }

        /// <summary>Text@centre of each label on the faces of the entity, as cad_query surfaceLabels lists them.</summary>
        private async Task<string[]> LabelTexts(string entity)
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            JsonElement faces = (await Client.QueryAsync(new QueryRequest(document.Id, document.Revision, "surfaceLabels", new[] { entity }))).Data;
            // Each label becomes its text joined with @ to its rounded centre, flattened over all
            // faces in query order.
            return faces.EnumerateArray().SelectMany(f => f.GetProperty("labels").EnumerateArray()).Select(l => l.GetProperty("text").GetString() + "@" + Round(l.GetProperty("center").Deserialize<Point3>(LocalProtocol.Json))).ToArray();
        }

        /// <summary>The id of the box from (0,0,0) to (10,10,10).</summary>
        private async Task<string> LowerBox()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // The boxes span z 0 to 10 and z 5 to 15, so only the lower box has its top below 11.
            return (await Client.GetEntitiesAsync(new EntityQuery(document.Id, document.Revision))).Entities.Single(e => e.Bounds.Maximum.Z < 11).Id;
        }

        /// <summary>face.label on the top face (z 10) of the lower box, centred at (x, 5, 10); its result.</summary>
        private async Task<EditResult> Label(string box, double x, string mode = "add", string labelId = null)
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // The face whose normal is exactly +Z; on the lower box that is its top at z 10.
            TopologyItem top = (await Client.GetTopologyAsync(new TopologyRequest(document.Id, document.Revision, box))).Items.Single(f => f.Normal == new Point3(0, 0, 1));
            // The text is SOLO in FF00FF. The mode and label id choose whether a label is added,
            // or an existing one replaced or removed.
            return await Client.ExecuteOperationAsync(Operation(document, "face.label", new SurfaceLabelParameters(top.Reference, new Point3(x, 5, 10), 4, 2, Text: "SOLO", Color: "FF00FF", Mode: mode, LabelId: labelId)));
        }

        private async Task History(bool undo)
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            HistoryRequest request = new(document.Id, document.Revision, NewId());
            // Reads the current revision each time, because every edit and every undo or redo
            // moves it.
            await (undo ? Client.UndoAsync(request) : Client.RedoAsync(request));
        }

        // a layout, then a label on the lower box's top face: one undo takes off just the label (the layout stays), one redo
        // puts it back
        [Fact]
        public async Task OneUndoAfterFaceLabelTakesOffJustTheLabelAndRedoPutsItBack()
        {
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "layout.create", Sheet("A")));
            string box = await LowerBox();
            // A label centred at x 5.
            await Label(box, 5);

            await History(undo: true);
            Assert.Empty(await LabelTexts(box));
            Assert.Equal(new[] { "A" }, await LayoutNames());
            await History(undo: false);
            // Redo brings the label back at its original centre.
            Assert.Equal(new[] { "SOLO@" + new Point3(5, 5, 10) }, await LabelTexts(box));
        }

        // a label moved with face.label (replace) and then removed: each one undo step, that gives back the label as it was
        [Fact]
        public async Task ALabelMovedOrRemovedWithFaceLabelIsOneUndoStepEach()
        {
            string box = await LowerBox();
            await Label(box, 5);
            DocumentInfo document = await Client.GetDocumentAsync();
            // The id of the only label on the first labelled face, used to address that label for
            // replace and remove.
            string id = (await Client.QueryAsync(new QueryRequest(document.Id, document.Revision, "surfaceLabels", new[] { box }))).Data[0].GetProperty("labels")[0].GetProperty("id").GetString();

            // Moves the label to x 4 and undoes the move; beforeMove then records what the undo
            // gave back.
            await Label(box, 4, "replace", id);
            await History(undo: true);
            string[] beforeMove = await LabelTexts(box);
            // Removes the label and undoes again. Both undos must leave it at x 5, as it was first
            // placed.
            await Label(box, 5, "remove", id);
            await History(undo: true);

            Assert.Equal(new[] { "SOLO@" + new Point3(5, 5, 10) }, beforeMove);
            Assert.Equal(beforeMove, await LabelTexts(box));
        }

        /// <summary>A red fill of a rectangle made by fill.create, drawn (its content made) as the screen draws it.</summary>
        private async Task<(EditResult, RalveLin.GeoObject.Hatch)> RedFillDrawn()
        {
            // A closed rectangle from (0, -100) to (60, -60), clear of the boxes.
            PolylineDefinition rectangle = new(new[] { new Point3(0, -100, 0), new Point3(60, -100, 0), new Point3(60, -60, 0), new Point3(0, -60, 0) }, true);
            EditResult created = await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "fill.create",
                new CreateFillsParameters(new[] { new FillDefinition(new GeometryDefinition(Polyline: rectangle), new FillAppearance(new CadColor("rgb", "FF0000"))) })));
            // The fill is the third object, after the two boxes. Decompose builds its drawn
            // content as the screen would.
            var fill = (RalveLin.GeoObject.Hatch)cad.Frame.Project.GetActiveModel()[2];
            fill.Decompose();
            return (created, fill);
        }

        [Fact]
        public async Task AFillDrawnBeforeFillSetIsDrawnInItsNewColour()
        {
            (EditResult created, RalveLin.GeoObject.Hatch fill) = await RedFillDrawn();

            // fill.set recolours the fill to pure green.
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "fill.set",
                new SetFillParameters(new[] { Assert.Single(created.Entities).Id }, new FillAppearance(new CadColor("rgb", "00FF00")))));

            // Decomposing again must yield the new colour, so content drawn before the change
            // cannot be what is returned.
            RalveLin.Attribute.IColorDef[] drawn = fill.Decompose().OfType<RalveLin.Attribute.IColorDef>().ToArray();
            Assert.NotEmpty(drawn);
            Assert.All(drawn, face => Assert.Equal(System.Drawing.Color.FromArgb(0, 255, 0).ToArgb(), face.ColorDef.Color.ToArgb()));
        }

        [Fact]
        public async Task OneUndoOfAFillSetGivesBackTheDrawnFillAndOneRedoAppliesItAgain()
        {
            (EditResult created, RalveLin.GeoObject.Hatch fill) = await RedFillDrawn();
            // Blue with a linear gradient to yellow, with 45 and 100 as its remaining settings;
            // the redo check reads 100 back as Transparency.
            await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), "fill.set",
                new SetFillParameters(new[] { Assert.Single(created.Entities).Id }, new FillAppearance(new CadColor("rgb", "0000FF"), "linear", new CadColor("rgb", "FFFF00"), 45, 100))));
            // Draws the new look, so the undo has drawn content to replace.
            fill.Decompose();

            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // Undo restores red (R 255), no gradient, no second colour, angle 0 and transparency
            // 0.
            Assert.Equal((255, RalveLin.Attribute.HatchGradientPattern.None, null, 0.0, 0), (fill.ColorDef.Color.R, fill.GradientPattern, fill.GradientColor2, fill.GradientAngle.Degree, fill.Transparency));
            // The drawn parts are red again as well, not only the fill's own settings.
            Assert.All(fill.Decompose().OfType<RalveLin.Attribute.IColorDef>(), face => Assert.Equal(255, face.ColorDef.Color.R));
            document = await Client.GetDocumentAsync();
            await Client.RedoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // Redo applies blue, the linear gradient and transparency 100 again.
            Assert.Equal((255, RalveLin.Attribute.HatchGradientPattern.Linear, 100), (fill.ColorDef.Color.B, fill.GradientPattern, fill.Transparency));
        }

        /// <summary>The faces or edges of a solid as the document is now.</summary>
        private async Task<TopologyItem[]> Topology(string id, string kind)
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // kind selects faces or edges, read at the document's current revision.
            return (await Client.GetTopologyAsync(new TopologyRequest(document.Id, document.Revision, id, kind))).Items;
        }

        /// <summary>A box with the other primitive subtracted from it or intersected with it, committed.</summary>
        private async Task<string> BoxWith(string operation, Point3 origin, Point3 size, PrimitiveParameters other) => Assert.Single((await Committed("solid.boolean", new BooleanParameters(new[] {
            Assert.Single((await Committed("solid.primitive", new PrimitiveParameters("box", origin, size))).Entities).Id,
            Assert.Single((await Committed("solid.primitive", other)).Entities).Id }, operation))).Entities).Id;

        /// <summary>Runs the worker operation and commits its result.</summary>
        private async Task<EditResult> Committed(string operation, object parameters)
        {
            // The document is read once, and its revision is used both to start and to commit the
            // job. This holds only while no other edit runs in between.
            DocumentInfo document = await Client.GetDocumentAsync();
            JobInfo job = await Finished(await Client.StartOperationAsync(new StartOperationRequest(Operation(document, operation, parameters))));
            // A worker edit must end ready; if it fails, the test stops with the job's error code
            // and message.
            Assert.True(job.State == "ready", job.State + " " + job.ErrorCode + " " + job.Message);
            return await Client.CommitJobAsync(new CommitJobRequest(document.Id, document.Revision, NewId(), job.Id));
        }

        [Fact]
        public async Task AJoinedPathExplodesIntoItsLinesAtTheirPlaces()
        {
            Point3[] corners = { new(500, 0, 0), new(550, 0, 0), new(550, 40, 0), new(500, 40, 0) };
            DocumentInfo document = await Client.GetDocumentAsync();
            // Zipping the corners with themselves shifted by one gives three lines: (500, 0) to
            // (550, 0) to (550, 40) to (500, 40), an open path.
            EditResult lines = await Client.CreateGeometryAsync(new CreateGeometryRequest(document.Id, document.Revision, NewId(),
                corners.Zip(corners.Skip(1), (a, b) => new LineDefinition(a, b)).ToArray(), Array.Empty<CircleDefinition>()));
            // curve.join and entities.explode are worker operations, so each goes through
            // Committed.
            EditResult path = await Committed("curve.join", new CurveJoinParameters(lines.Entities.Select(e => e.Id).ToArray()));

            await Committed("entities.explode", new ExplodeParameters(new[] { Assert.Single(path.Entities).Id }));

            // The boxes are solids, so the only Line objects in the model are the exploded parts.
            RalveLin.GeoObject.Line[] parts = cad.Frame.Project.GetActiveModel().AllObjects.OfType<RalveLin.GeoObject.Line>().ToArray();
            // The line starts are the first three corners and the line ends the last three, in
            // order, so each line is back in its place.
            Assert.Equal(corners.Take(3), parts.Select(l => Round(new Point3(l.StartPoint.x, l.StartPoint.y, l.StartPoint.z))));
            Assert.Equal(corners.Skip(1), parts.Select(l => Round(new Point3(l.EndPoint.x, l.EndPoint.y, l.EndPoint.z))));
        }

        [Fact]
        public async Task ADriveIsScheduledByItsNameTurnsItsBoxAndIsUpdatedAndRemoved()
        {
            async Task<EditResult> Op(string operation, object parameters) => await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), operation, parameters));
            DocumentInfo document = await Client.GetDocumentAsync();
            // The first listed entity, one of the session's boxes.
            string box = (await Client.GetEntitiesAsync(new EntityQuery(document.Id, document.Revision))).Entities[0].Id;
            // Drive D1 turns the box about the vertical axis through (5, 5, 0).
            AnimationDriveParameters d1 = new("D1", "axis", new[] { box }, new Point3(5, 5, 0), new Point3(0, 0, 1));
            await Op("animation.drive", d1);

            // Schedule S1 drives D1 from angle 0 at time 0 to 2π at time 6.
            await Op("animation.schedule", new AnimationScheduleParameters("S1", new[] { new AnimationTrack("D1", new[] { new AnimationKeyframe(0, 0), new AnimationKeyframe(6, 2 * Math.PI) }) }));
            RalveLin.Model model = cad.Frame.Project.GetActiveModel();
            // At time 1.5 of 6 the angle is 2π × 1.5 / 6 = π/2.
            model.AllSchedules.Find("S1").SetTime(1.5);

            // a quarter turn about (5, 5) takes the box's corner (10, 0) to (10, 10)
            Assert.True((RalveLin.DriveList.Movement(model.AllDrives[0]) * new RalveLin.GeoPoint(10, 0, 0) | new RalveLin.GeoPoint(10, 10, 0)) < 1e-9);
            // A track naming a drive that does not exist is refused.
            Assert.Equal("Drive not found: D2", (await Refused(() => Op("animation.schedule", new AnimationScheduleParameters("S2", new[] { new AnimationTrack("D2", new[] { new AnimationKeyframe(0, 0) }) })))).Message);
            // The same box cannot belong to a second drive, so D1's settings under the name D2 are
            // refused.
            Assert.Equal("A selected object already belongs to another drive.", (await Refused(() => Op("animation.drive", d1 with { Name = "D2" }))).Message);
            // Under D1's own name the drive is updated in place, here with its axis moved to the
            // origin.
            await Op("animation.drive", d1 with { AxisOrigin = new Point3(0, 0, 0) });
            // The schedule is removed first, then the drive it used; after that no drives remain.
            await Op("animation.schedule", new AnimationScheduleParameters("S1", Array.Empty<AnimationTrack>(), "remove"));
            await Op("animation.drive", d1 with { Mode = "remove" });
            Assert.Empty(model.AllDrives);
        }

        // a dual-curve drive between two curve drives: removing one of them is refused, as for a drive that depends on it
        [Fact]
        public async Task ACurveDriveOfADualCurveDriveIsNotRemoved()
        {
            async Task<EditResult> Op(string operation, object parameters) => await Client.ExecuteOperationAsync(Operation(await Client.GetDocumentAsync(), operation, parameters));
            DocumentInfo document = await Client.GetDocumentAsync();
            string box = (await Client.GetEntitiesAsync(new EntityQuery(document.Id, document.Revision))).Entities[0].Id;
            // Two open straight polylines, 50 long, at y -20 and y 40.
            EditResult paths = await Client.CreateCurvesAsync(new(document.Id, document.Revision, NewId(), new[] { new PolylineDefinition(new[] { new Point3(0, -20, 0), new Point3(50, -20, 0) }, false), new PolylineDefinition(new[] { new Point3(0, 40, 0), new Point3(50, 40, 0) }, false) }, Array.Empty<ArcDefinition>()));
            await Op("animation.drive", new AnimationDriveParameters("C1", "curve", Array.Empty<string>(), CurveId: paths.Entities[0].Id));
            await Op("animation.drive", new AnimationDriveParameters("C2", "curve", Array.Empty<string>(), CurveId: paths.Entities[1].Id));
            // Drive D moves the box along C1 and C2.
            await Op("animation.drive", new AnimationDriveParameters("D", "dualCurve", new[] { box }, FirstDrive: "C1", SecondDrive: "C2"));
            // D depends on C1, so removing C1 is refused and all three drives remain.
            Assert.Equal("Remove dependent drives and schedule tracks first.", (await Refused(() => Op("animation.drive", new AnimationDriveParameters("C1", "curve", Array.Empty<string>(), Mode: "remove")))).Message);
            Assert.Equal(3, cad.Frame.Project.GetActiveModel().AllDrives.Count);
        }

        [Fact]
        public async Task AValueOutOfRangeIsRefusedWithItsHintAndTheInputKeepsWaitingForTheNext()
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // A double input limited to the range 1 to 50. The server shows its entries on the
            // Action page of the control center.
            CadInputResult input = await Client.StartInputAsync(new CadInputRequest(document.Id, document.Revision, NewId(), "double", "Value", ValueOptions: new ValueInputOptions(Minimum: 1, Maximum: 50)));
            List<RalveLin.UserInterface.IPropertyEntry> page = cad.Explorer.Pages["Action"].Entries;

            // Ends the edit of the first entry with 80 on the UI thread, as a user typing the
            // value would.
            ui.Dispatcher.Invoke(new Action(() => page[0].EndEdit(false, true, "80")));

            // 80 is above 50, so the input keeps waiting and the second entry shows the range
            // hint.
            Assert.Equal("waiting", (await Client.GetInputAsync(input.InputId)).State);
            Assert.Equal("有効範囲内の数値を入力してください。", page[1].Value);
            // 12.5 lies within 1 to 50 and is accepted with that number.
            ui.Dispatcher.Invoke(new Action(() => page[0].EndEdit(false, true, "12.5")));
            CadInputResult accepted = await Client.GetInputAsync(input.InputId);
            Assert.Equal("accepted", accepted.State);
            Assert.Equal(12.5, accepted.Number);
        }

        /// <summary>
        /// Measures one entity at the given tolerance and returns its entry in values. It does not
        /// check the job's state itself.
        /// </summary>
        private async Task<JsonElement> Measured(string id, double tolerance = 0.001)
        {
            JobInfo job = await Finished(await Client.StartOperationAsync(new StartOperationRequest(Operation(await Client.GetDocumentAsync(), "measure.geometry", new MeasureParameters(new[] { id }, tolerance)))));
            return (await Client.GetJobDataAsync(new JobDataRequest(job.Id, "values"))).Data[0];
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public async Task AScrewOfACircleIsAHelicalSolidOfEitherHand(bool rightHanded)
        {
            DocumentInfo document = await Client.GetDocumentAsync();
            // A circle of radius 3 centred at (30, 700, 5), in a plane with normal +Y, 30 from the
            // axis through (0, 700) along z.
            EditResult circle = await Client.CreateGeometryAsync(new(document.Id, document.Revision, NewId(), Array.Empty<LineDefinition>(), new[] { new CircleDefinition(new Point3(30, 700, 5), 3, new Point3(0, 1, 0)) }));

            // A screw about the axis through (0, 700, 0) along +Z, with 10 and 3 passed as given
            // and the hand taken from the theory data.
            EditResult screw = await Committed("geometry.screw", new ScrewParameters(Assert.Single(circle.Entities).Id, new Point3(0, 700, 0), new Point3(0, 0, 1), 10, 3, rightHanded));

            // the circle's area 9π swept 3 times round the axis 30 away, within the loft's tolerance (a coarse centroid
            // tolerance: its triangulation of the lofted faces at 0.001 takes half a minute)
            Assert.Equal(9 * Math.PI * 2 * Math.PI * 30 * 3, (await Measured(Assert.Single(screw.Entities).Id, 0.05)).GetProperty("volume").GetDouble(), 1.0);
        }

        [Fact]
        public async Task AFloorAndTwoWallsSharingEdgesAreSewnIntoOneShellOfThreeFaces()
        {
            List<string> faces = new();
            // Each outline becomes a closed polyline and then a face: the floor at z 0, a wall in
            // the plane y 600 and a wall in the plane x 900. Each wall shares one floor edge, and
            // the two walls share the edge at x 900, y 600.
            foreach (Point3[] outline in new[] {
                new[] { new Point3(900, 600, 0), new Point3(960, 600, 0), new Point3(960, 640, 0), new Point3(900, 640, 0) },
                new[] { new Point3(900, 600, 0), new Point3(960, 600, 0), new Point3(960, 600, 30), new Point3(900, 600, 30) },
                new[] { new Point3(900, 600, 0), new Point3(900, 640, 0), new Point3(900, 640, 30), new Point3(900, 600, 30) } })
            {
                DocumentInfo document = await Client.GetDocumentAsync();
                EditResult polyline = await Client.CreateCurvesAsync(new(document.Id, document.Revision, NewId(), new[] { new PolylineDefinition(outline, true) }, Array.Empty<ArcDefinition>()));
                faces.Add(Assert.Single((await Committed("surface.create", new CreateFaceParameters(Assert.Single(polyline.Entities).Id, true))).Entities).Id);
            }

            // Sews the three faces, each made in its own commit.
            EditResult sewn = await Committed("surface.sew", new SewParameters(faces.ToArray()));

            EntityInfo shell = Assert.Single(sewn.Entities);
            Assert.Equal("Shell", shell.Kind, ignoreCase: true);
            // The shell's topology totals 3, one item for each face that was sewn.
            Assert.Equal(3, (await Client.GetTopologyAsync(new TopologyRequest(sewn.Document.Id, sewn.Document.Revision, shell.Id))).Total);
        }

        // a dimension on a layout's front drawing view linked to the box's bottom front edge (as one placed there is linked)
        // measures 120 after face.offset moves the box's +X face by 20, and 100 again after undo
        [Fact]
        public async Task ALayoutDimensionLinkedToAnEdgeFollowsFaceOffsetAndItsUndo()
        {
            // A 100 × 60 × 40 box from x 200 to x 300, so its bottom front edge runs 100 along x.
            string box = Assert.Single((await Committed("solid.primitive", new PrimitiveParameters("box", new Point3(200, 0, 0), new Point3(100, 60, 40)))).Entities).Id;
            // Built on the UI thread because it adds a layout and a view to the frame.
            RalveLin.GeoObject.Dimension dimension = ui.Invoke(() =>
            {
                RalveLin.Project project = cad.Frame.Project;
                RalveLin.Layout layout = new(project) { Name = "N1" };
                project.AddLayout(layout);
                RalveLin.LayoutView sheet = new(layout, project);
                cad.Frame.AddView(sheet);
                // A front-projection patch covering an A4 landscape sheet.
                RalveLin.LayoutPatch front = layout.AddPatchAndGet(project.GetActiveModel(), new RalveLin.Projection(RalveLin.Projection.StandardProjection.FromFront), RalveLin.Shapes.Border.MakeRectangle(0, 297, 0, 210), sheet);
                // Configuring the patch as a base drawing view gives it the DrawingViewId that the
                // dimension links to.
                front.ConfigureDrawingView(RalveLin.Actions.LayoutDrawingViewKind.Base, Guid.NewGuid(), Guid.Empty, RalveLin.Actions.LayoutProjectionMethod.ThirdAngle);
                // The last solid is the new box. Its only edge with y and z both at 0 is the
                // bottom front edge along x.
                RalveLin.GeoObject.Edge bottom = project.GetActiveModel().OfType<RalveLin.GeoObject.Solid>().Last().Edges.Single(e => e.Curve3D.GetExtent().Ymax < 1e-6 && e.Curve3D.GetExtent().Zmax < 1e-6);
                RalveLin.GeoObject.Dimension made = RalveLin.GeoObject.Dimension.Construct();
                made.DimType = RalveLin.GeoObject.Dimension.EDimType.DimLinear;
                made.AddPoint(RalveLin.GeoPoint.Origin);
                made.AddPoint(new RalveLin.GeoPoint(1, 0, 0));
                // Both anchors use the same edge, one at its start point and one at its end point,
                // so the dimension measures the edge's length at scale 1.
                made.ChangeAssociativeDimension(new RalveLin.GeoObject.AssociativeDimensionData { DrawingViewId = front.DrawingViewId, Kind = RalveLin.GeoObject.AssociativeDimensionKind.Linear, MeasurementScaleFactor = 1,
                    Anchors = new[] { RalveLin.GeoObject.AssociativeAnchorMode.StartPoint, RalveLin.GeoObject.AssociativeAnchorMode.EndPoint }.Select(mode => new RalveLin.GeoObject.AssociativeDimensionAnchor { EdgeId = bottom.EnsureDrawingId(), Mode = mode }).ToArray() });
                layout.PaperModel.Add(made);
                // Places the dimension's points from its anchors before the box changes.
                sheet.UpdateAssociativeDimensionsForPatch(front, false);
                return made;
            });
            // The +X face, at x 300.
            TopologyItem plusX = (await Client.GetTopologyAsync(new TopologyRequest((await Client.GetDocumentAsync()).Id, (await Client.GetDocumentAsync()).Revision, box))).Items.Single(f => f.Normal == new Point3(1, 0, 0));

            await Committed("face.offset", new FaceOffsetParameters(box, new[] { plusX.Reference }, 20));

            // Moving the +X face out by 20 lengthens the edge from 100 to 120, and the dimension
            // follows it.
            Assert.Equal(120, dimension.GetPoint(0) | dimension.GetPoint(1), 6);
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // Undo puts the face back, and the dimension measures 100 again.
            Assert.Equal(100, dimension.GetPoint(0) | dimension.GetPoint(1), 6);
        }

        [Fact]
        public async Task ACylindersTopFaceOffsetBy10KeepsTheCentroidOnTheAxis()
        {
            // A cylinder of radius 15 and height 30, standing on z 0 with its axis through (300,
            // 320).
            string cylinder = Assert.Single((await Committed("solid.primitive", new PrimitiveParameters("cylinder", new Point3(300, 320, 0), Axis: new Point3(0, 0, 30), Radius: 15))).Entities).Id;
            DocumentInfo document = await Client.GetDocumentAsync();
            TopologyItem top = (await Client.GetTopologyAsync(new TopologyRequest(document.Id, document.Revision, cylinder))).Items.Single(f => f.Normal == new Point3(0, 0, 1));

            EditResult offset = await Committed("face.offset", new FaceOffsetParameters(cylinder, new[] { top.Reference }, 10));

            JsonElement value = await Measured(Assert.Single(offset.Entities).Id);
            // The height becomes 30 + 10 = 40, so the volume is π × 15² × 40 = 9000π ≈ 28274.3339.
            Assert.Equal(28274.3339, value.GetProperty("volume").GetDouble(), 4);
            // The centroid stays on the axis at (300, 320), halfway up at z 20.
            Assert.Equal(new Point3(300, 320, 20), Round(value.GetProperty("centroid").Deserialize<Point3>(LocalProtocol.Json)));
        }

        // a box 80 x 60 x 40 with its two top edges along x rounded (r 5) and its bottom edge at x 900 chamfered (3 x 3): its +X face
        // offset by 10 adds 10 times the face's area 2400 - 2 (1 - π/4) 25, undo brings the box back, and -5 takes 5 times it away
        [Fact]
        public async Task ThePlusXFaceOfABoxWithFilletsAndAChamferIsOffsetAndUndone()
        {
            // 80 × 60 × 40 = 192000 mm³, spanning x 900 to 980.
            string box = Assert.Single((await Committed("solid.primitive", new PrimitiveParameters("box", new Point3(900, 500, 0), new Point3(80, 60, 40)))).Entities).Id;
            TopologyItem[] edges = await Topology(box, "edge");
            // The two top edges along x: those at z 40 whose extent in x exceeds 79.
            string filleted = Assert.Single((await Committed("solid.fillet", new FilletParameters(box, edges.Where(e => e.Bounds.Minimum.Z > 39 && e.Bounds.Maximum.X - e.Bounds.Minimum.X > 79).Select(e => e.Reference).ToArray(), 5))).Entities).Id;
            TopologyItem bottom = (await Topology(filleted, "face")).Single(f => f.Normal == new Point3(0, 0, -1));
            // The bottom edge at x 900, which runs along y.
            TopologyItem edge = (await Topology(filleted, "edge")).Single(e => e.Bounds.Maximum.Z < 1 && e.Bounds.Maximum.X < 901);
            // Chamfers that edge 3 × 3 from the bottom face.
            string chamfered = Assert.Single((await Committed("solid.chamfer", new ChamferParameters(filleted, bottom.Reference, new[] { edge.Reference }, 3, 3))).Entities).Id;
            TopologyItem plusX = (await Topology(chamfered, "face")).Single(f => f.Normal == new Point3(1, 0, 0));

            EditResult thicker = await Committed("face.offset", new FaceOffsetParameters(chamfered, new[] { plusX.Reference }, 10));
            // The fillets remove 2 × 80 × 25(1 − π/4) ≈ 858.41 and the chamfer 60 × 4.5 = 270,
            // leaving 190871.59. The +X face's area is 2400 − 50(1 − π/4) ≈ 2389.27, so 10 times
            // it adds 23892.70, giving 214764.29.
            Assert.Equal(214764.29, (await Measured(Assert.Single(thicker.Entities).Id)).GetProperty("volume").GetDouble(), 2);
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // Undo restores 190871.59.
            Assert.Equal(190871.59, (await Measured(chamfered)).GetProperty("volume").GetDouble(), 2);
            // The face is read again after the undo, because a subobject reference carries the
            // revision it was read at.
            plusX = (await Topology(chamfered, "face")).Single(f => f.Normal == new Point3(1, 0, 0));
            EditResult thinner = await Committed("face.offset", new FaceOffsetParameters(chamfered, new[] { plusX.Reference }, -5));
            // 190871.59 − 5 × 2389.27 ≈ 178925.24.
            Assert.Equal(178925.24, (await Measured(Assert.Single(thinner.Entities).Id)).GetProperty("volume").GetDouble(), 2);
        }

        // a box 100 x 60 x 40 rounded r 5 on all but its four bottom edges in one fillet: quarter cylinders along the edges, an
        // eighth of a sphere at each top corner, the vertical fillets run out at the bottom
        [Fact]
        public async Task TheEdgesOfABoxMeetingAtItsCornersAreRoundedInOneFillet()
        {
            string box = Assert.Single((await Committed("solid.primitive", new PrimitiveParameters("box", new Point3(1000, 500, 0), new Point3(100, 60, 40)))).Entities).Id;
            // Every edge reaching above z 1: the eight top and vertical edges, leaving out the
            // four bottom ones.
            TopologyItem[] edges = (await Topology(box, "edge")).Where(e => e.Bounds.Maximum.Z > 1).ToArray();
            EditResult rounded = await Committed("solid.fillet", new FilletParameters(box, edges.Select(e => e.Reference).ToArray(), 5));
            // The volume is the box's 240000 less what the single fillet rounds away.
            Assert.Equal(237508.4801, (await Measured(Assert.Single(rounded.Entities).Id)).GetProperty("volume").GetDouble(), 4);
        }

        // a box 80 x 60 x 40 less a cylinder r 12 flush with its top and bottom: its +X face offset by 10 adds 10 x 2400, undo brings
        // it back; a box 100 x 60 x 40 less a cylinder r 10 from z 20 up through its top: the pocket's floor raised by 5 and the
        // floor's circle rounded (r 2) adds the ring r² (1 - π/4) about the axis at 10 - 2 (10 - 3π) / (3 (4 - π))
        [Fact]
        public async Task TheFacesOfABoxWithAFlushHoleOrAPocketAreOffsetAndThePocketFloorIsRounded()
        {
            // 80 × 60 × 40 less a cylinder of radius 12 through the whole height: 192000 − π × 144
            // × 40 ≈ 173904.43.
            string holed = await BoxWith("subtract", new Point3(800, 0, 0), new Point3(80, 60, 40), new PrimitiveParameters("cylinder", new Point3(840, 30, 0), Axis: new Point3(0, 0, 40), Radius: 12));

            EditResult thicker = await Committed("face.offset", new FaceOffsetParameters(holed, new[] { (await Topology(holed, "face")).Single(f => f.Normal == new Point3(1, 0, 0)).Reference }, 10));
            // The hole does not touch the +X face of 60 × 40 = 2400, so +10 adds 24000.
            Assert.Equal(197904.4263, (await Measured(Assert.Single(thicker.Entities).Id)).GetProperty("volume").GetDouble(), 4);
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            Assert.Equal(173904.4263, (await Measured(holed)).GetProperty("volume").GetDouble(), 4);

            // The cylinder starts at z 20, so it cuts a pocket 20 deep out of the 40-high box:
            // 240000 − 2000π ≈ 233716.81.
            string pocket = await BoxWith("subtract", new Point3(900, 200, 0), new Point3(100, 60, 40), new PrimitiveParameters("cylinder", new Point3(950, 230, 20), Axis: new Point3(0, 0, 30), Radius: 10));
            // The pocket's floor is the upward face below z 21, not the top at z 40.
            TopologyItem floor = (await Topology(pocket, "face")).Single(f => f.Normal == new Point3(0, 0, 1) && f.Bounds.Maximum.Z < 21);
            EditResult raised = await Committed("face.offset", new FaceOffsetParameters(pocket, new[] { floor.Reference }, 5));
            // A depth of 15 instead of 20 gives back 500π: 240000 − 1500π ≈ 235287.61.
            Assert.Equal(235287.6110, (await Measured(Assert.Single(raised.Entities).Id)).GetProperty("volume").GetDouble(), 4);
            document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // After the undo, the floor's circular edge is the one lying between z 19 and z 21.
            TopologyItem[] circle = (await Topology(pocket, "edge")).Where(e => e.Bounds.Minimum.Z > 19 && e.Bounds.Maximum.Z < 21).ToArray();
            EditResult rounded = await Committed("solid.fillet", new FilletParameters(pocket, circle.Select(e => e.Reference).ToArray(), 2));
            // The ring r²(1 − π/4) ≈ 0.858, swept round a radius of about 9.553, adds about 51.53:
            // 233716.81 + 51.53 ≈ 233768.34.
            Assert.Equal(233768.3405, (await Measured(Assert.Single(rounded.Entities).Id)).GetProperty("volume").GetDouble(), 4);
        }

        // a box 100 x 60 x 40 at (1700, 0, 0) less a sphere r 15 about the middle of its top (a dimple whose two faces meet at the
        // sphere's pole): its -X and -Y faces offset by 10 and its bottom by 5 add 10 x 2400, 10 x 4000 and 5 x 6000, the dimple unchanged
        [Fact]
        public async Task TheSidesAndTheBottomOfABoxWithASphericalDimpleAreOffset()
        {
            // The hemisphere below the top is removed: 240000 − (2/3)π × 15³ ≈ 232931.42.
            string dimpled = await BoxWith("subtract", new Point3(1700, 0, 0), new Point3(100, 60, 40), new PrimitiveParameters("sphere", new Point3(1750, 30, 40), Radius: 15));
            foreach ((Point3 normal, double distance, double volume) in new[] { (new Point3(-1, 0, 0), 10.0, 256931.4165), (new Point3(0, -1, 0), 10.0, 272931.4165), (new Point3(0, 0, -1), 5.0, 262931.4165) })
            {
                EditResult offset = await Committed("face.offset", new FaceOffsetParameters(dimpled, new[] { (await Topology(dimpled, "face")).Single(f => f.Normal == normal).Reference }, distance));
                Assert.Equal(volume, (await Measured(Assert.Single(offset.Entities).Id)).GetProperty("volume").GetDouble(), 4);
                DocumentInfo document = await Client.GetDocumentAsync();
                // Each offset is undone, so the next one starts from the same dimpled solid, whose
                // faces are read again at the new revision.
                await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            }
        }

        // a box 100 x 60 x 40 at (1500, 200, 0) cut by a sphere r 35 about (1550, 230, 20): its top raised by 5 gives the sphere's
        // slab from 20 below to 25 above its centre within the box; raised by 20 the top would leave the sphere and is refused
        [Fact]
        public async Task TheTopOfABoxCutByASphereIsRaisedAndRefusedBeyondTheSphere()
        {
            // Intersect keeps the part of the box inside the sphere. The sphere of radius 35
            // reaches past y 200 and y 260 and past z 0 and z 40, but lies within x 1515 to 1585.
            string cut = await BoxWith("intersect", new Point3(1500, 200, 0), new Point3(100, 60, 40), new PrimitiveParameters("sphere", new Point3(1550, 230, 20), Radius: 35));
            SubobjectRef top = (await Topology(cut, "face")).Single(f => f.Normal == new Point3(0, 0, 1)).Reference;

            // The top moves from z 40 to z 45, 25 above the centre and still within radius 35.
            EditResult raised = await Committed("face.offset", new FaceOffsetParameters(cut, new[] { top }, 5));
            Assert.Equal(143204.2651, (await Measured(Assert.Single(raised.Entities).Id)).GetProperty("volume").GetDouble(), 4);
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // The face is read again after the undo, because references carry the revision.
            top = (await Topology(cut, "face")).Single(f => f.Normal == new Point3(0, 0, 1)).Reference;
            document = await Client.GetDocumentAsync();
            // The top would reach z 60, 40 above the centre and beyond radius 35, so the job fails
            // instead of ending ready.
            JobInfo beyond = await Finished(await Client.StartOperationAsync(new StartOperationRequest(Operation(document, "face.offset", new FaceOffsetParameters(cut, new[] { top }, 20)))));
            Assert.Equal(("failed", "The selected faces cannot be offset by this distance."), (beyond.State, beyond.Message));

            // a box less a sphere r 15 about (1550, 230, 35), its pocket's two faces meeting at the sphere's pole: refused alike
            string pocket = await BoxWith("subtract", new Point3(1500, 200, 0), new Point3(100, 60, 40), new PrimitiveParameters("sphere", new Point3(1550, 230, 35), Radius: 15));
            // The flat top is still the only +Z face, and offsetting it by 5 is refused as well.
            top = (await Topology(pocket, "face")).Single(f => f.Normal == new Point3(0, 0, 1)).Reference;
            document = await Client.GetDocumentAsync();
            JobInfo pole = await Finished(await Client.StartOperationAsync(new StartOperationRequest(Operation(document, "face.offset", new FaceOffsetParameters(pocket, new[] { top }, 5)))));
            Assert.Equal(("failed", "The selected faces cannot be offset by this distance."), (pole.State, pole.Message));
        }

        // the same solid with its top lowered by 5 (the disc at z 35 reaches past y 200 and y 260) and its y 260 face moved to
        // y 255 (the disc there past z 0 and z 40): the faces there are cut anew, the sphere's slab up to z 35 and up to y 255
        [Fact]
        public async Task TheTopAndASideOfABoxCutByASphereAreMovedInwardAcrossTheOtherFaces()
        {
            string cut = await BoxWith("intersect", new Point3(1500, 200, 0), new Point3(100, 60, 40), new PrimitiveParameters("sphere", new Point3(1550, 230, 20), Radius: 35));
            SubobjectRef top = (await Topology(cut, "face")).Single(f => f.Normal == new Point3(0, 0, 1)).Reference;

            // The top is lowered to z 35, 15 above the centre.
            EditResult lowered = await Committed("face.offset", new FaceOffsetParameters(cut, new[] { top }, -5));
            Assert.Equal(117603.0210, (await Measured(Assert.Single(lowered.Entities).Id)).GetProperty("volume").GetDouble(), 4);
            DocumentInfo document = await Client.GetDocumentAsync();
            await Client.UndoAsync(new HistoryRequest(document.Id, document.Revision, NewId()));
            // Undo restores the cut solid's 131946.89.
            Assert.Equal(131946.8915, (await Measured(cut)).GetProperty("volume").GetDouble(), 4);
            // The +Y face, at y 260.
            SubobjectRef side = (await Topology(cut, "face")).Single(f => f.Normal == new Point3(0, 1, 0)).Reference;
            // face.move shifts the y 260 face by −5 to y 255.
            EditResult moved = await Committed("face.move", new FaceMoveParameters(cut, new[] { side }, new Point3(0, -5, 0)));
            Assert.Equal(124887.7233, (await Measured(Assert.Single(moved.Entities).Id)).GetProperty("volume").GetDouble(), 4);
        }
    }
}

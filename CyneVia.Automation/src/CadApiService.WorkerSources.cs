/*
 * Loads a drawing file in the background and swaps it into the CAD frame only if the UI state
 * still matches what the caller captured before loading, reporting the outcome through a
 * TaskCompletionSource. It also maps each operation request to the entity IDs it takes as sources,
 * enforcing count and uniqueness rules, and collects the faces or edges of a solid, shell or
 * single face.
 */
using System.IO.Pipes;
using System.Runtime.CompilerServices;
using System.Security.AccessControl;
using System.Security.Principal;
using CyneVia.Api;
using RalveLin;
using RalveLin.GeoObject;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, IDisposable
{
	/// <summary>
	/// original and hadDocument are the frame project and UI availability captured by the caller.
	/// They are compared again on the UI side so that a drawing opened or replaced in the meantime
	/// is not overwritten. The method never throws: every failure, including the checks below, is
	/// passed to result.
	/// </summary>
	private async Task ReadAndInstallDocument(string path, OperationRequest request, Project original, bool hadDocument, TaskCompletionSource<EditResult> result)
	{
		try
		{
			// Reading runs on the thread pool so the UI stays responsive; a null read becomes
			// open_failed.
			Project loaded = await Task.Run(() => Project.ReadFromFile(path, "jdc", false, true) ?? throw new CadApiException("open_failed", "The native drawing could not be read."))
				.ConfigureAwait(false);
			var final = await Dispatch(delegate
			{
				IFrame frame = this.frameAccessor() ?? throw new CadApiException("cad_closed", "The CAD frame is unavailable.");
				// Both checks are needed: the frame may now hold a different project object, or
				// the UI may have gained or lost a document while the file was being read.
				if (!ReferenceEquals(frame.Project, original) || this.uiAvailable() != hadDocument)
					throw new CadApiException("document_changed", "The active drawing changed during loading; it was preserved.");
				if (!this.uiIdle())
					throw new CadApiException("cad_busy", "A dialog opened during loading; the current drawing was preserved.");
				if (hadDocument)
				{
					Current(true, true);
					ValidateTarget(request.DocumentId, request.ExpectedRevision);
					// An edit made during loading would be lost by the swap, so a modified project
					// stops the install.
					if (project.IsModified)
						throw new CadApiException("unsaved_changes", "The drawing was edited during loading; it was preserved.");
				}
				// When DocumentOpener is set, it installs the loaded project; otherwise Project is
				// assigned directly, which requires the frame to be a FrameImpl.
				if (DocumentOpener != null)
					DocumentOpener(loaded);
				else
					((FrameImpl)frame).Project = loaded;
				Current(false, true);
				// The snapshot is taken after the swap, so it describes the loaded drawing.
				return new EditResult(Snapshot(), System.Array.Empty<EntityInfo>(), true);
			}, CancellationToken.None).ConfigureAwait(false);
			result.TrySetResult(final);
		}
		catch (Exception ex)
		{
			result.TrySetException(ex);
		}
	}

	/// <summary>
	/// Operations not listed here fall through to WorkspaceSources, and every case passes through
	/// the same validation at the end.
	/// </summary>
	private static string[] WorkerSources(OperationRequest r)
	{
		string[] v = null;
		switch (r.Operation)
		{
		case "solid.primitive": v = PrimitiveSources(Parameters<PrimitiveParameters>(r)); break;
		case "geometry.helix": v = HelixSources(Parameters<HelixParameters>(r)); break;
		case "geometry.screw": v = new[] { Parameters<ScrewParameters>(r).ProfileId }; break;
		case "geometry.extrude": v = Parameters<ExtrudeParameters>(r).EntityIds; break;
		case "geometry.revolve": v = new[] { Parameters<RevolveParameters>(r).EntityId }; break;
		case "geometry.sweep": v = new[] { Parameters<SweepParameters>(r).ProfileId, Parameters<SweepParameters>(r).PathId }; break;
		case "geometry.loft":
			var l = Parameters<LoftParameters>(r);
			var guide = l.GuideId;
			// The optional guide is appended after the profiles, so profiles [a, b] with guide g
			// give [a, b, g]; a null guide adds nothing.
			v = l.ProfileIds.Concat(guide != null ? new[] { guide } : System.Array.Empty<string>()).ToArray(); break;
		case "solid.boolean": v = Parameters<BooleanParameters>(r).EntityIds; break;
		case "solid.fillet": v = new[] { Parameters<FilletParameters>(r).EntityId }; break;
		case "solid.fillet.resize": v = new[] { Parameters<ResizeFilletParameters>(r).EntityId }; break;
		case "solid.fillet.remove": v = new[] { Parameters<RemoveFacesParameters>(r).EntityId }; break;
		case "solid.chamfer": v = new[] { Parameters<ChamferParameters>(r).EntityId }; break;
		case "face.offset": v = new[] { Parameters<FaceOffsetParameters>(r).EntityId }; break;
		case "face.remove": v = new[] { Parameters<RemoveFacesParameters>(r).EntityId }; break;
		case "surface.trim": v = new[] { Parameters<SurfaceTrimParameters>(r).Target.EntityId, Parameters<SurfaceTrimParameters>(r).Cutter.EntityId }; break;
		case "surface.sew": v = Parameters<SewParameters>(r).EntityIds; break;
		case "surface.create": v = new[] { Parameters<CreateFaceParameters>(r).EntityId }; break;
		case "sheet.plate": v = new[] { Parameters<SheetPlateParameters>(r).ProfileId }; break;
		case "sheet.recognize": v = new[] { Parameters<SheetRecognizeParameters>(r).EntityId }; break;
		case "sheet.rules": v = new[] { Parameters<SheetRulesParameters>(r).EntityId }; break;
		case "sheet.flange": v = new[] { Parameters<SheetFlangeParameters>(r).EntityId }; break;
		case "sheet.bend": v = new[] { Parameters<SheetBendParameters>(r).EntityId, Parameters<SheetBendParameters>(r).LineId }; break;
		case "sheet.editBend": v = new[] { Parameters<SheetEditBendParameters>(r).EntityId }; break;
		case "sheet.hem": v = new[] { Parameters<SheetHemParameters>(r).EntityId }; break;
		case "sheet.jog": v = new[] { Parameters<SheetJogParameters>(r).EntityId }; break;
		case "sheet.contour": v = new[] { Parameters<SheetContourParameters>(r).EntityId }; break;
		case "sheet.relief": v = new[] { Parameters<SheetReliefParameters>(r).EntityId }; break;
		case "sheet.rip": v = new[] { Parameters<SheetRipParameters>(r).EntityId }; break;
		case "sheet.corner": v = new[] { Parameters<SheetCornerParameters>(r).EntityId }; break;
		case "sheet.refold":
		// Refold and unfold share one parameter type and source rule.
		case "sheet.unfold": v = new[] { Parameters<SheetBodyParameters>(r).EntityId }; break;
		case "sheet.flatPattern": v = new[] { Parameters<SheetFlatPatternParameters>(r).EntityId }; break;
		// A null entity ID is filtered out, so this case can yield an empty array, which still
		// passes the checks below.
		case "sheet.loft": v = new[] { Parameters<SheetLoftParameters>(r).EntityId }.Where(id => id != null).ToArray(); break;
		case "sheet.form": v = new[] { Parameters<SheetFormParameters>(r).EntityId }; break;
		case "sheet.editForm": v = new[] { Parameters<SheetEditFormParameters>(r).EntityId }; break;
		case "sheet.manageBend": v = new[] { Parameters<SheetManageBendParameters>(r).EntityId }; break;
		default: v = WorkspaceSources(r); break;
		}
		// Every case must yield a non-null array of at most 100 IDs, none of them null, empty or
		// whitespace. An empty array is accepted.
		if (v == null || v.Length > 100 || v.Any(string.IsNullOrWhiteSpace)) throw Invalid("Supply up to 100 valid source IDs.");
		// Duplicates are rejected: [a, b, a] has 2 distinct IDs out of 3 and fails.
		if (v.Distinct().Count() != v.Length) throw Invalid("Source IDs must be distinct.");
		return v;
	}

	/// <summary>
	/// These return no source IDs, so helix and primitive requests pass validation with an empty
	/// array.
	/// </summary>
	private static string[] HelixSources(HelixParameters p) { return System.Array.Empty<string>(); }

	private static string[] PrimitiveSources(PrimitiveParameters p) { return System.Array.Empty<string>(); }

	private static object[] NativeTopology(IGeoObject item, string kind)
	{
		Solid s = item as Solid;
		Shell shell = item as Shell;
		Face faceOwner = item as Face;
		// A solid contributes the faces of all its shells; any other object type yields no faces
		// and therefore an empty result.
		Face[] faces = s != null ? s.Shells.SelectMany(sh => sh.Faces).ToArray() : shell != null ? shell.Faces : faceOwner != null ? new[] { faceOwner } : System.Array.Empty<Face>();
		switch (kind)
		{
		case "face": return faces.Cast<object>().ToArray();
		// Distinct drops edge objects returned by more than one face, so each edge appears once.
		case "edge": return faces.SelectMany(f => f.AllEdges).Distinct().Cast<object>().ToArray();
		default: throw Invalid("Unsupported subobject kind.");
		}
	}
}

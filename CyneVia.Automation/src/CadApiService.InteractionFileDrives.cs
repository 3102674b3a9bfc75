/*
 * Creates a new animation drive of a requested kind, or updates an existing one found by id in the
 * document's drive list, on the host thread through OnHost. Before changing anything, it records
 * each current setting of the drive. It then checks the parent, the driven objects and any
 * conflicts with other drives. A single apply delegate writes either the requested values or the
 * recorded ones, and Execute gets it as a do/undo pair. The forward step names a new drive and
 * adds it to the list, and the undo step removes it again.
 */
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text.Json;
using System.Runtime.ExceptionServices;
using CyneVia.Api;
using CyneVia.Commands;
using RalveLin;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.OperationImplementation;

namespace CyneVia.Automation;

public sealed partial class CadApiService
{
    public AnimationOperationResult CreateAnimationDrive(AnimationDriveParameters p)
        => OnHost(() =>
        {
            // The list comes from the document itself, so adding or removing a drive inside
            // Execute changes the model directly.
            DriveList drives = new AnimationOperation().GetDriveList(doc);
            IDrive? existing = p.ExistingDriveId is null ? null : drives.FirstOrDefault(value => value.GlobalId == p.ExistingDriveId);
            // An id that is given but matches no drive reports drive_not_found; when a drive is
            // found, DriveKind is ignored and its kind is kept.
            if (p.ExistingDriveId is not null && existing is null) Fail("drive_not_found", "Source drive is missing.");
            IDrive drive = existing ?? p.DriveKind switch
            {
                AutomationDriveKinds.Axis => new AxisDrive { Location = p.Origin.ToModel(), Direction = (p.Axis ?? new Point3(0, 0, 1)).ToModel() },
                AutomationDriveKinds.Curve => new CurveDrive(),
                AutomationDriveKinds.DualCurve => new DualCurveDrive(),
                _ => throw new CadApiException("argument_invalid", "Invalid drive kind.")
            };
            GeoPoint origin = p.Origin.ToModel();
            // For a new drive the "old" values fall back to the requested ones, so undo leaves
            // them unchanged and only removes the drive. For an existing CurveDrive whose
            // NullPosition changes from 5 to 2, the forward step writes 2 and undo writes 5.
            GeoPoint oldOrigin = (drive as AxisDrive)?.Location ?? origin;
            GeoVector axis = (p.Axis ?? new Point3(0, 0, 1)).ToModel();
            GeoVector oldAxis = (drive as AxisDrive)?.Direction ?? axis;
            double oldNull = (drive as CurveDrive)?.NullPosition ?? p.NullPosition;
            // When no curve id is given, the current path of a CurveDrive is kept. An unknown
            // curve id gives null rather than an error.
            ICurve? curve = p.MoveAlongId is null ? (drive as CurveDrive)?.MoveAlong : doc.CurveGeometries.FirstOrDefault(value => value.GlobalID == p.MoveAlongId);
            ICurve? oldCurve = (drive as CurveDrive)?.MoveAlong ?? curve;
            bool oldTangent = (drive as CurveDrive)?.Tangential ?? p.Tangential;
            // Only CurveDrives are searched, so an id that names a drive of another kind gives
            // null without an error.
            CurveDrive? first = p.FirstDriveId is null ? null : drives.OfType<CurveDrive>().FirstOrDefault(value => value.GlobalId == p.FirstDriveId);
            CurveDrive? oldFirst = (drive as DualCurveDrive)?.FirstDrive ?? first;
            CurveDrive? second = p.SecondDriveId is null ? null : drives.OfType<CurveDrive>().FirstOrDefault(value => value.GlobalId == p.SecondDriveId);
            CurveDrive? oldSecond = (drive as DualCurveDrive)?.SecondDrive ?? second;
            bool oldStretch = (drive as DualCurveDrive)?.Stretch ?? p.Stretch;
            IDrive? parent = drives.FirstOrDefault(value => value.GlobalId == p.DependsOnId);
            if (p.DependsOnId is not null && parent is null) Fail("not_found", "Parent drive is missing.");
            if (parent is not null && Cycle(drive, parent).Invoke(parent)) Fail("drive_cycle", "A drive cannot depend on itself through its ancestry.");
            IDrive? oldParent = drive.DependsOn;
            double oldPosition = drive.Position;
            // Every driven id is resolved before any change; one unknown id throws not_found and
            // nothing is modified.
            IGeoObject[] objects = p.DrivenObjectIds.Select(id => Object(id) ?? throw new CadApiException("not_found", "Driven object not found.")).ToArray();
            IGeoObject[] oldObjects = drive.DrivenObjects;
            if (new DriveSchedule(drives).Schedules.Any(s => s.GetPositions().Any(k => k.Item1 == existing)))
            {
                IGeoObject[] members = existing!.DrivenObjects;
                Execute(new UndoHistory.DoItNow("Automation drive"), () => { AutomationDirectEditing.SetDrivenObjects(existing!, Array.Empty<IGeoObject>()); drives.Remove(existing!); RefreshAnimation(); }, () => { drives.Add(existing!); AutomationDirectEditing.SetDrivenObjects(existing!, members); RefreshAnimation(); }, new Point3?());
                Fail("drive_conflict", "Remove the conflicting drive schedule before replacing its driver.");
            }
            if (drives.OfType<CurveDrive>().Any(k => (k != existing && objects.Contains(k.ActuatingPoint) && DrivesAny(p, k)) || (existing is null && DrivesAny(p, k) && PathsIntersect(k.Path, objects[0].Path))))
                Fail("curve_conflict", "A curve drive is already active on that point/path.");
            // An object actuated by the drive being edited is allowed; one actuated by any other
            // drive fails.
            if (objects.Any(o => o.Actuator is not null && o.Actuator != existing)) Fail("drive_conflict", "Single-point geometry already has another driver.");
            // Each type check runs on its own, and RefreshAnimation follows every write in both
            // directions.
            Action<bool> apply = forward =>
            {
                if (drive is AxisDrive a) { a.Location = forward ? origin : oldOrigin; a.Direction = forward ? axis : oldAxis; }
                if (drive is CurveDrive c) { c.NullPosition = forward ? p.NullPosition : oldNull; c.MoveAlong = forward ? curve : oldCurve; c.Tangential = forward ? p.Tangential : oldTangent; }
                if (drive is DualCurveDrive d) { d.FirstDrive = forward ? first : oldFirst; d.SecondDrive = forward ? second : oldSecond; d.Stretch = forward ? p.Stretch : oldStretch; }
                drive.DependsOn = forward ? parent : oldParent; drive.Position = forward ? p.Position : oldPosition; AutomationDirectEditing.SetDrivenObjects(drive, forward ? objects : oldObjects); RefreshAnimation();
            };
            Execute(new UndoHistory.DoItNow("Automation drive"), () =>
            {
                // The name is set only for a new drive; for an existing drive, p.Name is not
                // applied.
                if (existing is null) { drive.Name = p.Name; drives.Add(drive); }
                apply(true);
            }, () => { apply(false); if (existing is null) drives.Remove(drive); }, new Point3?());
            return new AnimationOperationResult(CadApiStatus.Succeeded, API);
        });
}

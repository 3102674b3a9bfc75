/*
 * Builds a network surface from two families of open curves that the user picks through two
 * inputs. When the mouse is released over a curve, that curve is added to or removed from the
 * active family. Curves already used in the other family are skipped. Each change rebuilds the
 * preview, which needs at least two curves per family and a successful
 * NetworkSurfaceOperation.TryCreate. Preselected curves all go into the first family. Enter moves
 * through the stages, and OnDone commits the previewed shell inside one undo frame, optionally
 * deleting source curves owned directly by a model.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions;

/// <summary>
/// Creates a network surface from two selected sets of open curves.
/// </summary>
public sealed class Constr3DNetworkSurface : ConstructAction
{
    /// <summary>
    /// Null when the action was started without a selection; it is only read by ApplyPreselection.
    /// </summary>
    private readonly GeoObjectList preselection;
    private readonly List<CurveSelection> firstDirection;
    private readonly List<CurveSelection> secondDirection;
    private GeoObjectInput firstInput;
    private GeoObjectInput secondInput;
    /// <summary>
    /// Set by the first curve ever added and never reset, even if that curve is later removed; its
    /// attributes are copied onto the preview shell.
    /// </summary>
    private IGeoObject attributeSource;

    public Constr3DNetworkSurface() : this(null) { }

    public Constr3DNetworkSurface(GeoObjectList selection)
    {
        preselection = selection == null ? null : new GeoObjectList(selection);
        firstDirection = new List<CurveSelection>();
        secondDirection = new List<CurveSelection>();
    }

    public override bool AutoRepeat() => false;

    public override string GetID() => "Constr.Face.NetworkSurface";

    public override void OnSetAction()
    {
        TitleId = GetID();
        // A bare face sits as the active object while the inputs are set up; ShowActiveObject is
        // switched off at the end so nothing is drawn until a preview exists.
        ActiveObject = Face.Construct();

        firstInput = CreateFamilyInput("Constr.Face.NetworkSurface.DirectionU");
        firstInput.MouseOverGeoObjectsEvent += OnMouseOverFirstDirection;
        secondInput = CreateFamilyInput("Constr.Face.NetworkSurface.DirectionV");
        secondInput.MouseOverGeoObjectsEvent += OnMouseOverSecondDirection;
        SetInput(firstInput, secondInput);
        ShowAttributes = true;

        base.OnSetAction();
        ApplyPreselection();
        UpdateInputDisplay(firstInput, firstDirection, null);
        UpdateInputDisplay(secondInput, secondDirection, null);
        ShowActiveObject = false;
    }

    /// <summary>
    /// Both inputs take several lightweight curves and stay mandatory until their family holds two
    /// curves.
    /// </summary>
    private static GeoObjectInput CreateFamilyInput(string resourceId)
    {
        return new GeoObjectInput(resourceId)
        {
            MultipleInput = true,
            Optional = false,
            ExcludeDraftLines = true,
            ObjectPickMode = PickMode.lightweightCurves,
            FallbackToNormalPickOnClick = true,
            IncludeNearestEdge = true
        };
    }

    private void ApplyPreselection()
    {
        if (preselection == null || preselection.Count == 0) return;
        // Preselected objects that are not valid open curves are silently dropped, and duplicates
        // are not filtered here.
        for (int i = 0; i < preselection.Count; i++)
            TryAddCurve(firstDirection, preselection[i], false);
        firstInput.Optional = firstDirection.Count >= 2;
        // With, for example, three preselected lines, the first family is locked and the user
        // starts directly on the second direction.
        if (firstDirection.Count >= 2) { firstInput.Fixed = true; SetFocus(secondInput, true); }
    }

    private bool OnMouseOverFirstDirection(GeoObjectInput sender, IGeoObject[] objects, bool up)
        => OnMouseOverFamily(sender, objects, up, firstDirection, secondDirection);

    private bool OnMouseOverSecondDirection(GeoObjectInput sender, IGeoObject[] objects, bool up)
        => OnMouseOverFamily(sender, objects, up, secondDirection, firstDirection);

    private bool OnMouseOverFamily(GeoObjectInput sender, IGeoObject[] objects, bool up,
                                   List<CurveSelection> family, List<CurveSelection> otherFamily)
    {
        // The candidate is the first valid curve under the cursor that is not in the other family,
        // so one curve cannot serve as both a U and a V curve.
        IGeoObject candidate = FindCandidate(objects, otherFamily);
        if (candidate == null) return false;
        // While hovering, returning true only marks the curve as usable; the selection changes
        // only when the mouse is released.
        if (!up) return true;

        int selected = FindSelection(family, candidate);
        // Picking an already selected curve again removes it, so each click toggles membership.
        if (selected >= 0) family.RemoveAt(selected);
        else if (!TryAddCurve(family, candidate, true)) return false;

        // The input may be skipped and its error cleared only once the family has two curves.
        sender.Optional = family.Count >= 2;
        sender.SetError(family.Count >= 2 ? null : StringTable.GetString("Constr.NetworkSurface.Error.NeedTwo"));
        UpdateInputDisplay(sender, family, candidate);
        RebuildPreview();
        return true;
    }

    private static IGeoObject FindCandidate(IGeoObject[] objects, List<CurveSelection> excluded)
    {
        if (objects == null) return null;
        for (int i = 0; i < objects.Length; i++)
        {
            var candidate = objects[i];
            if (IsValidCurve(candidate) && FindSelection(excluded, candidate) < 0) return candidate;
        }
        return null;
    }

    private static bool IsValidCurve(IGeoObject source)
    {
        // Rejects closed, singular or non-path curves, and any curve whose Clone throws or returns
        // null.
        if (source is not ICurve curve || curve.IsClosed || curve.IsSingular
            || !IsSolidPathSelectionCandidate(source))
            return false;
        try { return curve.Clone() != null; } catch { return false; }
    }

    private bool TryAddCurve(List<CurveSelection> family, IGeoObject source, bool rejectDuplicate)
    {
        if (!IsValidCurve(source) || source is not ICurve original) return false;
        if (rejectDuplicate && FindSelection(family, source) >= 0) return false;
        ICurve clone;
        try { clone = original.Clone(); } catch { return false; }
        if (clone == null) return false;

        // Curve holds the clone that is passed to the surface operation; Original and Owner keep
        // the picked object so it can be shown in the input and removed later.
        family.Add(new CurveSelection { Curve = clone, Original = source, Owner = source.Owner });
        attributeSource ??= source;
        return true;
    }

    private static int FindSelection(List<CurveSelection> family, IGeoObject source)
    {
        if (family == null || source == null) return -1;
        for (int i = 0; i < family.Count; i++)
            if (ReferenceEquals(family[i].Original, source)) return i;
        return -1;
    }

    private static void UpdateInputDisplay(GeoObjectInput input, List<CurveSelection> family,
                                           IGeoObject current)
    {
        if (input == null) return;
        var curves = new IGeoObject[family.Count];
        for (int i = 0; i < family.Count; i++) curves[i] = family[i].Original;
        // Keeps the current curve highlighted if it is still selected, otherwise falls back to the
        // last one. Example: after b is removed from a, b, c, the fallback is c.
        IGeoObject fallback = current != null && FindSelection(family, current) >= 0 ? current :
            (curves.Length > 0 ? curves[^1] : null);
        input.SetGeoObject(curves, fallback);
    }

    private bool RebuildPreview()
    {
        // The preview is cleared first, so an incomplete or failed build leaves nothing shown.
        ActiveObject = null;
        ShowActiveObject = false;
        if (firstDirection.Count < 2 || secondDirection.Count < 2) return false;
        var first = new List<ICurve>(firstDirection.Count);
        var second = new List<ICurve>(secondDirection.Count);
        for (int i = 0; i < firstDirection.Count; i++) first.Add(firstDirection[i].Curve);
        for (int i = 0; i < secondDirection.Count; i++) second.Add(secondDirection[i].Curve);
        if (!NetworkSurfaceOperation.TryCreate(first, second, Frame?.Project, out Shell shell, out _))
        {
            // The error is always reported on the second input, whichever family changed.
            secondInput?.SetError(StringTable.GetString("Constr.NetworkSurface.Error.Invalid"));
            return false;
        }
        if (attributeSource != null) shell.CopyAttributes(attributeSource);
        ActiveObject = shell;
        ShowActiveObject = true;
        secondInput?.SetError(null);
        return true;
    }

    public override bool OnEnter(object sender)
    {
        // First stage: the first family has enough curves but is not yet locked, so the base
        // handler moves on.
        if (firstDirection.Count >= 2 && !firstInput.Fixed) return base.OnEnter(sender);
        if (!firstInput.Fixed)
        {
            firstInput.SetError(StringTable.GetString("Constr.NetworkSurface.Error.NeedTwo"));
            return true;
        }
        // Finishing needs a preview that is currently shown, not just two curves in each family.
        if (secondDirection.Count >= 2 && ShowActiveObject && ActiveObject != null)
        {
            OnDone();
            return true;
        }
        // With two or more second-direction curves and no shown preview, the surface build failed,
        // so the invalid message is used.
        secondInput.SetError(secondDirection.Count < 2
            ? StringTable.GetString("Constr.NetworkSurface.Error.NeedTwo")
            : StringTable.GetString("Constr.NetworkSurface.Error.Invalid"));
        return true;
    }

    public override void OnDone()
    {
        // With no valid preview, the base handler runs without an undo frame, a style update or
        // sketch removal.
        if (!ShowActiveObject || ActiveObject == null)
        {
            base.OnDone();
            return;
        }

        // The style update, the curve removals and the base completion share one undo step.
        using (Frame.Project.Undo.UndoFrame)
        {
            KeepAsLastStyle(ActiveObject);
            if (Constr3DSketchCleanup.DeleteAfterSolidCreated(Frame))
            {
                RemoveTopLevelSketches(firstDirection);
                RemoveTopLevelSketches(secondDirection);
            }
            base.OnDone();
        }
    }

    private static void RemoveTopLevelSketches(List<CurveSelection> selections)
    {
        // The set keeps an object that appears in the list twice from being removed twice.
        var removed = new HashSet<IGeoObject>();
        for (int i = 0; i < selections.Count; i++)
        {
            CurveSelection selection = selections[i];
            // Only curves owned directly by a Model are deleted; curves held by any other owner
            // are left in place.
            if (selection.Original != null && selection.Owner is Model
                && removed.Add(selection.Original))
            {
                selection.Owner.Remove(selection.Original);
            }
        }
    }

    private sealed class CurveSelection
    {
        internal ICurve Curve;
        internal IGeoObject Original;
        internal IGeoObjectOwner Owner;
    }
}

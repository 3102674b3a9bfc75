/*
 * Lets the user build a set of solids and shows their combined volume and centroid, marking the
 * centroid with a cross point. Preselected solids start the set and are calculated right away.
 * Each click on a solid adds or removes it and calculates again. Calculate writes a two-line text
 * into resultValue, UpdateResultRows splits it into two rows, and two read-only inputs read those
 * rows.
 */
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using Point = RalveLin.GeoObject.Point;

namespace RalveLin.Actions;

internal sealed class CalculateSolidMassProperties : ConstructAction
{
    /// <summary>
    /// Solids being measured, without duplicates. Clicks toggle membership, so a solid never
    /// appears twice.
    /// </summary>
    private readonly List<Solid> selectedSolids;
    /// <summary>
    /// Built in OnSetAction before the preselection path can call Calculate, which is why Calculate
    /// dereferences it without a null check.
    /// </summary>
    private Point? centroidPoint;
    /// <summary>
    /// Set by each Calculate; OnDone refuses to finish while it is false.
    /// </summary>
    private bool hasResult;
    private string resultValue = string.Empty;
    /// <summary>
    /// Always two entries, one per read-only result field.
    /// </summary>
    private readonly string[] resultRows = new string[2];

    internal CalculateSolidMassProperties(IEnumerable<IGeoObject>? preselectedObjects)
    {
        // Non-solids are dropped and repeated references collapsed; a null argument gives an empty
        // list.
        selectedSolids = preselectedObjects?.OfType<Solid>().Distinct().ToList() ?? new List<Solid>();
    }

    public override void OnSetAction()
    {
        this.TitleId = GetID();
        this.centroidPoint = Point.Construct();
        this.centroidPoint.Symbol = PointSymbol.Cross;
        this.centroidPoint.Size = 5.0;
        this.Frame.Project?.SetDefaults(this.centroidPoint);

        GeoObjectInput solidInput = new("Measure.Calculate.Solids")
        {
            MultipleInput = true
        };
        solidInput.MouseOverGeoObjectsEvent += OnMouseOverSolids;

        // With a preselection the pick becomes optional and results show at once, before any
        // click.
        if (this.selectedSolids.Count > 0)
        {
            IGeoObject[] solids = this.selectedSolids.Cast<IGeoObject>().ToArray();
            solidInput.SetGeoObject(solids, solids[0]);
            solidInput.Optional = true;
            Calculate();
        }

        // Both inputs read their rows through delegates at display time, so they show whatever the
        // latest Calculate left.
        StringInput resultInput = new("Measure.Calculate.Result") { ReadOnly = true, Optional = true };
        resultInput.GetStringEvent += () => this.resultRows[0] ?? string.Empty;
        StringInput detailInput = new("Measure.Calculate.Result") { ReadOnly = true, Optional = true };
        detailInput.GetStringEvent += () => this.resultRows[1] ?? string.Empty;

        SetInput(solidInput, resultInput, detailInput);
        ShowAttributes = true;
        base.OnSetAction();
    }

    private bool OnMouseOverSolids(GeoObjectInput sender, IGeoObject[]? objects, bool up)
    {
        Solid? solid = objects?.OfType<Solid>().FirstOrDefault();
        if (solid == null) return false;
        // Hovering over a solid (up false) only reports a usable object; the selection changes
        // only on release.
        if (!up) return true;
        // Remove returns false when the solid is absent, so a release toggles it into or out of
        // the set.
        if (!this.selectedSolids.Remove(solid)) this.selectedSolids.Add(solid);
        IGeoObject[] selected = this.selectedSolids.Cast<IGeoObject>().ToArray();
        // Pushes the updated set back so the input shows the same solids as the list.
        sender.SetGeoObject(selected, solid);
        Calculate();
        return true;
    }

    private void Calculate()
    {
        this.hasResult = CalculationGeometry.TryGetSolidMassProperties(this.selectedSolids, 0.01, out var result);
        if (!this.hasResult)
        {
            // On failure the marker and the old text are cleared so stale results are not shown.
            this.ActiveObject = null;
            this.resultValue = string.Empty;
            UpdateResultRows();
            return;
        }

        this.centroidPoint!.Location = result.Centroid;
        this.resultValue =
            $"容積 = {CalculationTextAction.FormatNumber(result.Volume)}\n" +
            $"重心点 = {CalculationTextAction.FormatNumber(result.Centroid.x)}, {CalculationTextAction.FormatNumber(result.Centroid.y)}, {CalculationTextAction.FormatNumber(result.Centroid.z)}";
        UpdateResultRows();
        this.ActiveObject = this.centroidPoint;
    }

    private void UpdateResultRows()
    {
        // CRLF and lone CR become LF before splitting; lines past the second are ignored and
        // missing ones become empty. Example: "A\r\nB" gives rows "A" and "B".
        string[] rows = (this.resultValue ?? string.Empty).Replace("\r\n", "\n", System.StringComparison.Ordinal).Replace('\r', '\n').Split('\n');
        for (int i = 0; i < this.resultRows.Length; i++)
        {
            this.resultRows[i] = i < rows.Length ? rows[i] : string.Empty;
        }
    }

    public override void OnDone()
    {
        // Without a valid result, finishing is ignored and the action stays open.
        if (!this.hasResult) return;
        base.OnDone();
    }

    public override string GetID()
    {
        return "MenuId.Measure.Calculate.SolidMassProperties";
    }
}

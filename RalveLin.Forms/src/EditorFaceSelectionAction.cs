/*
 * Lets the user pick faces in the editor. A click toggles a single face, a left drag adds faces by
 * rectangle, and Enter, a right click or the finish command hand the set to commit. The selected
 * faces live in a HashSet seeded with the initial faces, are mirrored in the feedback highlight,
 * and each change reports the new count through changed. A left press only records the rectangle
 * start; the move and release handlers then decide whether it became a drag beyond the drag-width
 * setting or stays a click. The action is removed only when commit returns true, so a rejected set
 * leaves the user picking; Escape removes it without committing.
 */
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs; using MouseButtons = RalveLin.Substitutes.MouseButtons; using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Action = RalveLin.Actions.Action;

namespace RalveLin.Forms;

internal sealed class EditorFaceSelectionAction : Action
{
    private readonly HashSet<Face> selected;
    private readonly Func<Face[], bool> commit;
    private readonly Action<int> changed;
    /// <summary>
    /// Set once commit accepts the set, so later Enter or finish calls don't commit a second time.
    /// </summary>
    private bool accepted;
    private Point rectangleStart;
    private Point rectangleEnd;
    /// <summary>
    /// Non-null while a left press in this view is pending; ClearRectangle resets it to null.
    /// </summary>
    private IView? rectangleView;
    /// <summary>
    /// Becomes true once the pointer passes the threshold. Only then is a rubber band drawn, and
    /// only then does ClearRectangle erase one.
    /// </summary>
    private bool rectangleDragging;

    internal EditorFaceSelectionAction(
        IEnumerable<Face> initial,
        Func<Face[], bool> commit,
        Action<int> changed)
    {
        selected = new HashSet<Face>(initial);
        this.commit = commit;
        this.changed = changed;
    }

    public override string GetID() => "DynamicBlock.Editor.FaceSelection";

    public override void OnSetAction()
    {
        base.OnSetAction();
        foreach (Face face in selected)
            FeedBack.AddSelected(face);
        changed(selected.Count);
    }

    public override void OnMouseDown(MouseEventArgs e, IView view)
    {
        // Any press first drops a pending rectangle, for example a right press during a left drag.
        ClearRectangle();
        if (e.Button == MouseButtons.Left)
        {
            rectangleStart = rectangleEnd = new Point(e.X, e.Y);
            rectangleView = view;
            return;
        }
        base.OnMouseDown(e, view);
    }

    public override void OnMouseMove(MouseEventArgs e, IView view)
    {
        if (rectangleView is null)
        {
            base.OnMouseMove(e, view);
            return;
        }
        // Moving into another view, or moving with the left button released, abandons the
        // rectangle and falls back to the default handling.
        if (!ReferenceEquals(rectangleView, view) || (e.Button & MouseButtons.Left) == 0)
        {
            ClearRectangle();
            base.OnMouseMove(e, view);
            return;
        }
        UpdateRectangleEnd(e);
        if (rectangleDragging)
            view.Canvas?.SetRubberBand(RectangleBounds(), rectangleEnd.X < rectangleStart.X);
    }

    private void UpdateRectangleEnd(MouseEventArgs e)
    {
        rectangleEnd = new Point(e.X, e.Y);
        // The threshold comes from Select.DragWidth, defaulting to 5 and clamped to at least 1. A
        // press at (100,100) moved to (104,106) has a Y change of 6, which is over 5, so it counts
        // as a drag. Once set, the flag stays set even if the pointer comes back.
        int threshold = Math.Max(1, Frame.GetIntSetting("Select.DragWidth", 5));
        if (Math.Abs(rectangleEnd.X - rectangleStart.X) > threshold ||
            Math.Abs(rectangleEnd.Y - rectangleStart.Y) > threshold)
            rectangleDragging = true;
    }

    /// <summary>
    /// The +1 makes the right and bottom edges inclusive. A drag from (10,20) to (4,25) gives left
    /// 4, top 20, right 11 and bottom 26.
    /// </summary>
    private Rectangle RectangleBounds() => Rectangle.FromLTRB(
        Math.Min(rectangleStart.X, rectangleEnd.X),
        Math.Min(rectangleStart.Y, rectangleEnd.Y),
        Math.Max(rectangleStart.X, rectangleEnd.X) + 1,
        Math.Max(rectangleStart.Y, rectangleEnd.Y) + 1);

    private void ClearRectangle()
    {
        if (rectangleDragging)
            rectangleView?.Canvas?.ClearRubberBand();
        rectangleView = null;
        rectangleDragging = false;
    }

    private void SelectRectangle(IView view)
    {
        if (view.ProjectedModel is null || view.Model is null)
            return;
        // Without a pick area, the method returns without reporting a change.
        Projection.PickArea? area = view.Projection.GetPickSpace(RectangleBounds());
        if (area is null)
            return;
        // True for a left-to-right drag, and passed to each face's HitTest.
        bool crossing = rectangleStart.X < rectangleEnd.X;
        GeoObjectList objects = view.Model.GetObjectsFromRect(
            area,
            new Wintellect.PowerCollections.Set<Attribute.Layer>(view.ProjectedModel.GetVisibleLayers()),
            PickMode.exacltyOn,
            Frame.Project.FilterList,
            null);
        var added = new List<IGeoObject>();
        foreach (Face face in objects.OfType<Face>())
        {
            // Faces CanSelect rejects, faces missing the area, and faces already selected (Add
            // returns false) are skipped, so a rectangle only adds and never deselects.
            if (!CanSelect(face, view) ||
                !((IGeoObjectImpl)face).HitTest(area, crossing) ||
                !selected.Add(face))
                continue;
            added.Add(face);
        }
        if (added.Count > 0)
            FeedBack.AddSelected(added);
        // The count is reported and the view repainted even when nothing was added.
        changed(selected.Count);
        view.InvalidateAll();
    }

    public override void OnMouseUp(MouseEventArgs e, IView view)
    {
        if (e.Button == MouseButtons.Right)
        {
            // A right-button release acts like Enter and finishes the selection.
            _ = OnEnter();
            return;
        }
        if (e.Button != MouseButtons.Left)
        {
            base.OnMouseUp(e, view);
            return;
        }
        if (rectangleView is not null)
        {
            if (!ReferenceEquals(rectangleView, view))
            {
                ClearRectangle();
                return;
            }
            UpdateRectangleEnd(e);
            // A real drag selects by rectangle, and the finally block erases the rubber band even
            // if that throws. A press that never passed the threshold falls through to the click
            // pick below.
            if (rectangleDragging)
            {
                try { SelectRectangle(view); }
                finally { ClearRectangle(); }
                return;
            }
            ClearRectangle();
        }
        // The click pick intersects the view beam with each picked face's surface and keeps the
        // nearest hit that lies on the face and in front of the beam origin.
        Face? target = null;
        double targetDistance = double.MaxValue;
        var point = new Point(e.X, e.Y);
        Axis beam = view.Projection.PointBeam(point);
        foreach (Face face in view.PickObjects(point, PickMode.exacltyOn).OfType<Face>())
        {
            if (!CanSelect(face, view))
                continue;
            foreach (GeoPoint2D parameter in face.Surface.GetLineIntersection(beam.Location, beam.Direction))
            {
                GeoPoint2D bounded = parameter;
                if (!face.Contains(ref bounded, true))
                    continue;
                // The distance is the hit point's offset projected onto the normalized beam
                // direction. Negative values lie behind the origin and are ignored. With hits at 3
                // and 7, the face hit at 3 wins.
                double distance = (face.Surface.PointAt(bounded) - beam.Location) * beam.Direction.Normalized;
                if (distance >= 0 && distance < targetDistance)
                {
                    target = face;
                    targetDistance = distance;
                }
            }
        }
        if (target is null)
            return;
        // The nearest face toggles: it is removed if already selected, otherwise added.
        if (selected.Remove(target))
            FeedBack.RemoveSelected(target);
        else
        {
            selected.Add(target);
            FeedBack.AddSelected(target);
        }
        changed(selected.Count);
        view.InvalidateAll();
    }

    public override bool OnEnter() => Finish();

    public override bool OnEnter(object? sender) => Finish();

    private bool Finish()
    {
        ClearRectangle();
        // An empty set never commits. The method returns true in every case, so the input counts
        // as handled either way.
        if (!accepted && selected.Count > 0 && commit(selected.ToArray()))
        {
            accepted = true;
            RemoveThisAction();
        }
        return true;
    }

    public override void OnInactivate(Action action, bool removing)
    {
        ClearRectangle();
        base.OnInactivate(action, removing);
    }

    public override void OnRemoveAction()
    {
        ClearRectangle();
        base.OnRemoveAction();
    }

    /// <summary>
    /// Any display change invalidates screen coordinates, so the pending rectangle is dropped.
    /// </summary>
    public override void OnDisplayChanged(DisplayChangeArg change)
    {
        ClearRectangle();
        base.OnDisplayChanged(change);
    }

    public override bool OnEscape()
    {
        RemoveThisAction();
        return true;
    }

    public override bool OnCommand(string id) =>
        id == "MenuId.Construct.Finish" ? Finish() : base.OnCommand(id);
}

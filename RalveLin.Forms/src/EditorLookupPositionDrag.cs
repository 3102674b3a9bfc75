/*
 * Drags a lookup position that starts at a known point and mouse-down location. While the left
 * button is held, it previews snapped positions; on release it commits the new point if it differs
 * from the original. Movement counts only after the pointer leaves half the system drag size
 * around the press, and once moved it stays moved. Release, Escape, a move without the left
 * button, and being inactivated by another action all go through Finish, which removes the action
 * once; removal always calls ended.
 */
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs; using MouseButtons = RalveLin.Substitutes.MouseButtons; using System;
using System.Drawing;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Action = RalveLin.Actions.Action;

namespace RalveLin.Forms;

internal sealed class EditorLookupPositionDrag : Action
{
    private readonly GeoPoint original;
    private readonly Point mouseDown;
    private readonly Action<GeoPoint> preview;
    private readonly Action<GeoPoint> commit;
    private readonly System.Action ended;
    private bool moved;
    private bool finished;

    internal EditorLookupPositionDrag(
        GeoPoint original,
        Point mouseDown,
        Action<GeoPoint> preview,
        Action<GeoPoint> commit,
        System.Action ended)
    {
        this.original = original;
        this.mouseDown = mouseDown;
        this.preview = preview;
        this.commit = commit;
        this.ended = ended;
    }

    public override string GetID() => "DynamicBlock.Editor.LookupPosition[LeaveSelectProperties]";

    private bool HasMoved(MouseEventArgs e)
    {
        // If the drag size is 4 by 4, the threshold is 2 pixels per axis, so a pointer 3 pixels
        // right of the press counts as moved.
        moved |= Math.Abs(e.X - mouseDown.X) > System.Windows.Forms.SystemInformation.DragSize.Width / 2 ||
            Math.Abs(e.Y - mouseDown.Y) > System.Windows.Forms.SystemInformation.DragSize.Height / 2;
        return moved;
    }

    private GeoPoint Position(MouseEventArgs e, IView view)
    {
        SnapPointFinder.DidSnapModes mode = default;
        GeoPoint p = SnapPoint(e, original, view, out mode);
        // The snapped point's z is dropped, keeping the position on the z = 0 plane.
        return new GeoPoint(p.x, p.y, 0.0);
    }

    public override void OnMouseMove(MouseEventArgs e, IView view)
    {
        if (e.Button != MouseButtons.Left)
        {
            // A move without the left button held, for example after a release elsewhere, cancels
            // without committing.
            OnEscape();
            return;
        }
        if (HasMoved(e))
            preview(Position(e, view));
    }

    public override void OnMouseUp(MouseEventArgs e, IView view)
    {
        if (e.Button != MouseButtons.Left || finished)
            return;
        // A release with no movement keeps the original, so a plain click commits nothing.
        GeoPoint destination = HasMoved(e) ? Position(e, view) : original;
        // Finished before commit runs, so a second release cannot commit again. Changes of 1e-9 or
        // less count as no move.
        Finish();
        if ((destination - original).Length > 1e-9)
            commit(destination);
    }

    private void Finish()
    {
        if (finished)
            return;
        finished = true;
        RemoveThisAction();
    }

    public override bool OnEscape()
    {
        Finish();
        return true;
    }

    public override void OnInactivate(Action next, bool removingAction)
    {
        // Inactivated by another action, the drag cancels. During its own removal there is nothing
        // left to do.
        if (!removingAction)
            OnEscape();
    }

    public override void OnRemoveAction()
    {
        ended();
        base.OnRemoveAction();
    }
}

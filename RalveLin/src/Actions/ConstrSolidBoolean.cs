/*
 * Replaces two solids with the union, difference or intersection of them. Preselected solids fill
 * two slots, and the remaining ones are picked. Calculate computes the result into a field and
 * shows it as feedback, with both inputs drawn transparent. OnDone removes both solids, adds the
 * result to the first solid's model, and clears the selection.
 */
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The boolean operations of two solids: union, difference (the first without the second) and
    /// intersection. The solids are the first two selected solids when the action starts, otherwise they
    /// are picked. Both are replaced by the result as one undo step; a pair that gives no result is refused.
    /// </summary>
    internal class ConstrSolidBoolean : ConstructAction
    {
        internal enum BooleanKind
        {
            Fuse,
            Difference,
            Intersect
        }

        private readonly BooleanKind kind;
        /// <summary>
        /// Slot 0 is the first solid and slot 1 the second; a difference is slot 0 minus slot 1.
        /// </summary>
        private readonly Solid[] solids = new Solid[2];
        /// <summary>
        /// Null whenever there is no usable result.
        /// </summary>
        private Solid[] result;

        public ConstrSolidBoolean(BooleanKind kind, GeoObjectList selection)
        {
            this.kind = kind;
            Solid[] selected = selection.OfType<Solid>().Take(2).ToArray();
            // Takes at most two selected solids; any empty slot stays null and is picked.
            for (int i = 0; i < selected.Length; i++) solids[i] = selected[i];
        }

        public override string GetID()
        {
            return "Constr.Solid." + kind;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            SetInput(SolidInput(0, "Boolean.FirstSolid"), SolidInput(1, "Boolean.SecondSolid"));
            base.OnSetAction();
            // Runs after the inputs exist, so a preselected pair shows its preview at once.
            Calculate();
        }

        private GeoObjectInput SolidInput(int index, string resourceId)
        {
            GeoObjectInput input = new GeoObjectInput(resourceId);
            input.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                // The solid already in the other slot is skipped, so one solid can't fill both.
                Solid solid = picked.OfType<Solid>().FirstOrDefault(s => !ReferenceEquals(s, solids[1 - index]));
                if (solid == null) return false;
                Solid old = solids[index];
                solids[index] = solid;
                sender.SetGeoObject(new IGeoObject[] { solid }, solid);
                // The first pick is always kept. The second is kept only if Calculate succeeds;
                // otherwise the previous solid goes back into the slot.
                if (index == 0 || Calculate()) return true;
                solids[index] = old;
                return false;
            };
            if (solids[index] != null)
            {
                input.SetGeoObject(new IGeoObject[] { solids[index] }, solids[index]);
                input.Fixed = true;
            }
            return input;
        }

        private bool Calculate()
        {
            // Clearing the feedback first ensures a failed calculation leaves no stale preview.
            FeedBack.ClearAll();
            result = null;
            if (solids[0] == null || solids[1] == null) return false;
            switch (kind)
            {
                case BooleanKind.Fuse:
                    Solid united = Solid.Unite(solids[0], solids[1]);
                    // Unite yields one solid, which is wrapped so all three operations give an
                    // array.
                    if (united != null) result = new[] { united };
                    break;
                case BooleanKind.Difference:
                    result = Solid.Subtract(solids[0], solids[1]);
                    break;
                default:
                    result = Solid.Intersect(solids[0], solids[1]);
                    break;
            }
            // An empty array counts as failure, just like null.
            if (result == null || result.Length == 0)
            {
                result = null;
                return false;
            }
            foreach (Solid s in result)
            {
                // Every result part takes the attributes of the first solid.
                s.CopyAttributes(solids[0]);
                FeedBack.Add(s);
            }
            FeedBack.AddTransparent(solids[0]);
            FeedBack.AddTransparent(solids[1]);
            return true;
        }

        public override void OnDone()
        {
            FeedBack.ClearAll();
            // Needs a result and a first solid that belongs to a model; the result goes into that
            // model.
            if (result == null || !(solids[0].Owner is Model model)) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Remove(solids[0]);
                (solids[1].Owner as Model)?.Remove(solids[1]);
                foreach (Solid s in result) model.Add(s);
            }
            // The selection is cleared because the selected solids were removed.
            Frame.SelectedObjects = new GeoObjectList();
        }
    }
}

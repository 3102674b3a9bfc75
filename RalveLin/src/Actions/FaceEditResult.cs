using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The prepared result of a face edit (move, offset, rotate ...): the shell that is replaced
    /// and its replacement, applied together with the other edits as one undo step.
    /// </summary>
    public class FaceEditResult
    {
        public Shell Original { get; set; }
        public Shell Replacement { get; set; }
        /// <summary>The whole solid when a sheet-metal part was edited (replaces the solid of <see cref="Original"/>).</summary>
        public Solid SheetMetalResult { get; set; }
        /// <summary>The hole feature data after the edit, if holes moved with it.</summary>
        public Solid HoleResult { get; set; }
        /// <summary>The parametric history of an offset, kept for later edits.</summary>
        public Parametric OffsetHistory { get; set; }
        /// <summary>A replacement of a standalone surface is added as a face, not as a solid.</summary>
        public bool AddAsSurface { get; set; }

        /// <summary>True if the replacement can take the place of the original in its model.</summary>
        public bool CanApply => Original != null && Replacement != null && Original.Owner != null;

        /// <summary>Replaces every original by its replacement in one undo step; false (and nothing changed) if one can't be applied.</summary>
        /// <remarks>A shell of a solid gives a new solid (the sheet-metal or hole result when there is one, else a solid of
        /// the replacement shell) with the attributes of the old one; a standalone shell is replaced by the replacement shell,
        /// or by its face when <see cref="AddAsSurface"/>.</remarks>
        public static bool ApplyAll(IFrame frame, IList<FaceEditResult> results)
        {
            if (frame?.Project == null || results == null || results.Count == 0) return false;
            List<(IGeoObject oldObject, IGeoObject newObject, Model model)> replacements = new List<(IGeoObject, IGeoObject, Model)>();
            foreach (FaceEditResult result in results)
            {
                if (result == null || !result.CanApply) return false;
                IGeoObject oldObject = result.Original.Owner as Solid ?? (IGeoObject)result.Original;
                if (!(oldObject.Owner is Model model)) return false;
                IGeoObject newObject;
                if (oldObject is Solid)
                {
                    newObject = result.SheetMetalResult ?? result.HoleResult ?? Solid.MakeSolid(result.Replacement);
                }
                else if (result.AddAsSurface && result.Replacement.Faces.Length == 1)
                {
                    newObject = result.Replacement.Faces[0];
                }
                else
                {
                    newObject = result.Replacement;
                }
                if (newObject == null) return false;
                newObject.CopyAttributes(oldObject);
                replacements.Add((oldObject, newObject, model));
            }
            using (frame.Project.Undo.UndoFrame)
            {
                foreach ((IGeoObject oldObject, IGeoObject newObject, Model model) in replacements)
                {
                    model.Remove(oldObject);
                    model.Add(newObject);
                }
                // the dimensions of the layouts' drawing views follow an offset's edges
                foreach (FaceEditResult result in results) if (result.OffsetHistory != null) AssociativeDimensionHistory.RebindAfterFaceOffset(frame.Project, result.Original, result.Replacement, result.OffsetHistory);
            }
            return true;
        }
    }
}

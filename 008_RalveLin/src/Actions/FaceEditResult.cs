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
        public static bool ApplyAll(IFrame frame, IList<FaceEditResult> results)
        {
            throw new NotImplementedException();
        }
    }
}

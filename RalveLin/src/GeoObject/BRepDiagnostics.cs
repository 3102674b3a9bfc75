using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Strict checks of B-rep objects (face loops, shells, solids); reason describes the first findings.
    /// </summary>
    public static class BRepDiagnostics
    {
        public static bool ValidateFaceLoopsStrict(Face face, double precision, out string reason)
        {
            bool ok = BRepFaceLoopValidator.ValidateFace(face, precision, out BRepFaceLoopValidationReport report);
            reason = report.ToString();
            return ok;
        }

        /// <summary>The loops of every face; an open shell (a surface) may pass, its callers check closedness where they need it.</summary>
        public static bool ValidateShellStrict(Shell shell, double precision, out string reason)
        {
            bool ok = BRepFaceLoopValidator.ValidateShell(shell, precision, out BRepFaceLoopValidationReport report);
            reason = report.ToString();
            return ok;
        }

        public static bool ValidateSolidStrict(Solid solid, double precision, out string reason)
        {
            if (solid == null)
            {
                reason = "solid is null";
                return false;
            }
            Shell[] shells = solid.Shells;
            if (shells.Length == 0)
            {
                reason = "solid has no shell";
                return false;
            }
            foreach (Shell shell in shells)
            {
                if (!ValidateShellStrict(shell, precision, out reason)) return false;
                if (!shell.IsClosed)
                {
                    reason = "shell is not closed: " + shell.OpenEdgesExceptPoles.Length + " open edges";
                    return false;
                }
            }
            reason = string.Empty;
            return true;
        }
    }
}

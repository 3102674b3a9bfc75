/*
 * Keeps a per-thread ambient layout patch and current curve so that line-width resolution can
 * substitute the width the patch gives that curve. ForPatch opens the outer scope and ForCurve
 * nests inside it. Disposing restores the earlier values, so scopes must be disposed in reverse
 * order of creation.
 */
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin {
    /// <summary>Ambient thickness override used while one registered curve of a layout is re-drawn.</summary>
    public sealed class DrawingEdgeAppearanceScope : System.IDisposable {
        /// <summary>
        /// ThreadStatic gives each thread its own values, which start as null on every thread.
        /// </summary>
        [System.ThreadStatic] static LayoutPatch patch;
        [System.ThreadStatic] static IGeoObject curve;
        private readonly LayoutPatch beforePatch;
        private readonly IGeoObject beforeCurve;
        private readonly System.IDisposable suppression;
        internal static bool IsLayout => patch != null;
        /// <summary>
        /// Saves the current ambient values before overwriting them, which lets scopes nest.
        /// </summary>
        private DrawingEdgeAppearanceScope(LayoutPatch next, IGeoObject nextCurve, System.IDisposable suppression) {
            beforePatch = patch;
            beforeCurve = curve;
            this.suppression = suppression;
            patch = next;
            curve = nextCurve;
        }
        internal static System.IDisposable ForPatch(LayoutPatch next, System.IDisposable suppression) =>
            new DrawingEdgeAppearanceScope(next, null, suppression);
        internal static System.IDisposable ForCurve(IGeoObject next) =>
            patch == null ? null : new DrawingEdgeAppearanceScope(patch, next, null);
        public static LineWidth ResolveWidth(LineWidth original, bool printing) {
            if (patch == null || curve == null) return original;
            double width = patch.GetDrawingEdgeWidth(curve);
            // A width of zero or less means no override, so the caller's width is kept.
            if (width <= 0) return original;
            return new LineWidth("", width);
        }
        public void Dispose() {
            patch = beforePatch;
            curve = beforeCurve;
            // Only scopes created by ForPatch carry a suppression; it is disposed after the
            // ambient values are restored.
            suppression?.Dispose();
        }
    }
}

namespace RalveLin
{
    public static partial class DrawingUnits
    {
        /// <summary>
        /// Millimetres per coordinate unit of the model the frame shows (its active view's model, else the project's
        /// active model): 1 for drawings in millimetres; 1 without a model.
        /// </summary>
        public static double CoordinateMillimetersPerUnit(IFrame frame)
        {
            Model model = frame?.ActiveView?.Model ?? frame?.Project?.GetActiveModel();
            return model?.DefinitionCoordinateUnitFactor ?? 1.0;
        }
    }
}

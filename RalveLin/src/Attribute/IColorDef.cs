namespace RalveLin.Attribute
{
    /// <summary>
    /// An object that carries a colour.
    /// </summary>
    public interface IColorDef
    {
        ColorDef ColorDef { get; set; }
        /// <summary>
        /// Sets the colour of this object; objects with children also pass it to the children that
        /// have no colour (or to all of them when overwriteChildNullColor is set).
        /// </summary>
        void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false);
    }
}

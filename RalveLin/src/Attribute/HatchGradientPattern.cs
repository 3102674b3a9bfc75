namespace RalveLin.Attribute
{
    /// <summary>
    /// The colour gradient of a hatch from its colour to GradientColor2; the patterns from
    /// Hemispherical on are radial.
    /// </summary>
    public enum HatchGradientPattern
    {
        None,
        Linear,
        Cylinder,
        InverseCylinder,
        Curved,
        InverseCurved,
        Hemispherical
    }
}

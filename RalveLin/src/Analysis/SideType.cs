using RalveLin.Shapes;

namespace RalveLin.Analysis;

/// <summary>
/// Names of the positions of a point relative to a border, as the analysis code spells them.
/// </summary>
public static class SideType
{
    public const Border.Position inside = Border.Position.Inside;
}

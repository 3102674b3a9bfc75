/*
 * Pairs a parameter id with the part of it an action targets.
 */
namespace RalveLin
{
    public sealed class DynamicActionParameterTarget
    {
        public int ParameterId { get; set; }
        public DynamicParameterTargetPart Part { get; set; }
    }
}

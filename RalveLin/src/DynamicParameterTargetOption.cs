/*
 * Describes one target option whose values are read-only outside this assembly, since every setter
 * is internal.
 */
namespace RalveLin
{
    public sealed class DynamicParameterTargetOption
    {
        public int Id { get; internal set; }
        public string Label { get; internal set; }
        public bool SinglePoint { get; internal set; }
        public bool ChainActions { get; internal set; }
    }
}

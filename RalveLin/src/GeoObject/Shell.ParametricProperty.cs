namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A parametric property of the shell (a named value that drives a modification).
        /// </summary>
        [System.Serializable]
        internal class ParametricProperty
        {
        }
    }
}

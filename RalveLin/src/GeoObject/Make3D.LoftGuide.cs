namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// The guide curve of a loft: its path, the sweep frame along it, the used parameter range and
        /// the (normalized) parameters of the sections on it.
        /// </summary>
        private sealed class LoftGuide
        {
            public Path Path;
            public GeneralSweptCurve Frame;
            public double StartParameter;
            public double EndParameter;
            public double[] SectionParameters;
        }
    }
}

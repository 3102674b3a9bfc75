using System;

namespace RalveLin.DXF
{
    /// <summary>
    /// Writes projects as DXF files (on the ACadSharp document model).
    /// </summary>
    public class Export
    {
        /// <summary>
        /// Writes the objects of the active model of <paramref name="project"/> as the DXF file of a sheet metal
        /// flat pattern; coordinates are in <paramref name="unit"/>, which is written as the drawing unit.
        /// </summary>
        public void WriteFlatPatternFile(Project project, string fileName, Model.Units unit)
        {
            throw new NotImplementedException();
        }
    }
}

using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Writes the objects of a project as a STEP (ISO 10303-21) file.
    /// </summary>
    public class ExportStep
    {
        public ExportStep()
        {
        }

        /// <summary>
        /// Writes the surfaces so that IFC can take them over (no surface kinds IFC lacks).
        /// </summary>
        public bool IfcCompatibleSurfaces { get; set; }

        public void WriteToFile(string fileName, Project project)
        {
            System.IO.File.WriteAllBytes(fileName, WriteToByteArray(project));
        }

        public byte[] WriteToByteArray(Project project)
        {
            throw new NotImplementedException();
        }
    }
}

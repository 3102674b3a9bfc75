namespace RalveLin.Actions
{
    /// <summary>
    /// How a face is aligned to a target face.
    /// </summary>
    public enum FaceAlignmentMode
    {
        Parallel,
        Opposed
    }
}

namespace RalveLin.Actions
{
    /// <summary>
    /// Feedback that is painted above everything else, without depth test.
    /// </summary>
    public interface ITopmostFeedBack : IFeedBack
    {
    }
}

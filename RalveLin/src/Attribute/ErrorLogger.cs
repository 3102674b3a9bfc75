namespace RalveLin.Attribute
{
    /// <summary>
    /// Holder of error logging helpers that files import with "using static".
    /// </summary>
    public static class ErrorLogger
    {
    }
}

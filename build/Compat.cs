// Members that the files call and that .NET Framework 4.8 lacks, and Polyfill does not add.
namespace System
{
    static class CompatExtensions
    {
        extension(double)
        {
            public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
        }
    }
}

// Members that the files call and that .NET Framework 4.8 lacks, and Polyfill does not add.
namespace System
{
    static class CompatExtensions
    {
        extension(double)
        {
            public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
        }
        extension(string s)
        {
            public string Replace(string oldValue, string newValue, StringComparison comparisonType)
            {
                ArgumentException.ThrowIfNullOrEmpty(oldValue);
                var result = new System.Text.StringBuilder();
                int start = 0, i;
                while ((i = s.IndexOf(oldValue, start, comparisonType)) >= 0) { result.Append(s, start, i - start).Append(newValue); start = i + oldValue.Length; }
                return result.Append(s, start, s.Length - start).ToString();
            }
        }
    }
}

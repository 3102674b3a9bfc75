// Members that the files call and that .NET Framework 4.8 lacks, and Polyfill does not add.
namespace System
{
    static class CompatExtensions
    {
        extension(double)
        {
            public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
        }
        extension(Math)
        {
            // The sign is read from the raw bits, so a y of -0.0 counts as negative: CopySign(3,
            // -0.0) gives -3.
            public static double CopySign(double x, double y) => BitConverter.DoubleToInt64Bits(y) < 0 ? -Math.Abs(x) : Math.Abs(x);
        }
        extension(IO.Path)
        {
            // A path is fully qualified if it starts with "/", with a UNC "\\", or with a drive
            // letter, a colon and a separator: "C:/x" qualifies, "C:x" does not.
            public static bool IsPathFullyQualified(string path) =>
                path.StartsWith("/") || path.StartsWith(@"\\") || (path.Length >= 3 && char.IsLetter(path[0]) && path[1] == ':' && (path[2] == '\\' || path[2] == '/'));
        }
        extension(string s)
        {
            public string Replace(string oldValue, string newValue, StringComparison comparisonType)
            {
                ArgumentException.ThrowIfNullOrEmpty(oldValue);
                var result = new System.Text.StringBuilder();
                int start = 0, i;
                // Searching resumes after each match, so inserted text is never searched again:
                // "aAa" with "a" replaced by "b" under OrdinalIgnoreCase gives "bbb".
                while ((i = s.IndexOf(oldValue, start, comparisonType)) >= 0) { result.Append(s, start, i - start).Append(newValue); start = i + oldValue.Length; }
                return result.Append(s, start, s.Length - start).ToString();
            }
        }
    }
}

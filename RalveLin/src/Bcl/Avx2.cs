// Stands in for System.Runtime.Intrinsics.X86.Avx2 (.NET Core 3.0+), missing on net48. The framework offers no
// CPU feature test, so AVX2 is reported as not supported and callers take their path without it.
namespace System.Runtime.Intrinsics.X86
{
    internal static class Avx2
    {
        public static bool IsSupported => false;
    }
}

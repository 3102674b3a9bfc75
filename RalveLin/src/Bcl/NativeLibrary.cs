// Stands in for System.Runtime.InteropServices.NativeLibrary (.NET Core 3.0+), missing on net48: the exported
// symbol of a library that the caller loaded with LoadLibraryEx (Windows, kernel32 GetProcAddress).
namespace System.Runtime.InteropServices
{
    internal static class NativeLibrary
    {
        [DllImport("kernel32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private static extern IntPtr GetProcAddress(IntPtr module, string name);

        public static IntPtr GetExport(IntPtr handle, string name)
        {
            if (handle == IntPtr.Zero) throw new ArgumentNullException(nameof(handle));
            IntPtr res = GetProcAddress(handle, name);
            if (res == IntPtr.Zero) throw new EntryPointNotFoundException("Export not found: " + name);
            return res;
        }
    }
}

/*
 * Runs a sparse linear solve in a native Windows library and turns its callbacks and result codes
 * into progress text and exceptions. The library is loaded and its solve export bound on the first
 * Run, then the delegate is kept for later calls. The managed callback reports progress and
 * returns 1 to tell the native side to stop.
 */
using System;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using System.Text;
using System.Diagnostics;
using Path = System.IO.Path;

namespace RalveLin.Analysis;

/// <summary>Declares native interop types and helpers to call the native library for linear analysis.</summary>
internal static class AnalysisNativeLinear
{
    /// <summary>
    /// Bound on first use in Run and reused afterward.
    /// </summary>
    private static Solve? solver;

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    private delegate int Progress(int iteration, double residual);

    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    private delegate int Solve(int n, int[] start, int[] column, double[] values,
        double[] rhs, int blockSize, int modes, double[] nullspace, double[] inverseScale,
        [Out] double[] answer, out int iterations, out double residual, Progress progress,
        StringBuilder error, int errorSize);

    [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Unicode)]
    private static extern IntPtr LoadLibraryEx(string path, IntPtr file, uint flags);

    private static string LibraryPath => Path.Combine(AppContext.BaseDirectory, "AnalysisNative",
        "IxviToAnalysisLinear.dll");

    /// <summary>
    /// Callers should check this before Run, since Run only fails once it tries to load the file.
    /// </summary>
    internal static bool IsAvailable => OperatingSystem.IsWindows() &&
        Environment.Is64BitProcess && File.Exists(LibraryPath);

    internal static double[] Run(int[] start, int[] column, double[] value, double[] b, int dof,
        double[] modes, double[] inverseScale, CancellationToken token, Action<string>? progress,
        out int iterations, out double residual)
    {
        if (solver == null)
        {
            var loaded = LoadLibraryEx(LibraryPath, IntPtr.Zero, 0x00001100);
            if (loaded == IntPtr.Zero) throw new IOException("3D高速計算ライブラリを読み込めません。AnalysisNativeフォルダーを確認してください。");
            solver = Marshal.GetDelegateForFunctionPointer<Solve>(NativeLibrary.GetExport(loaded, "jdca_amg_solve"));
        }
        var clock = Stopwatch.StartNew(); double last = 0; Exception? callbackError = null;
        var callback = new Progress((it, error) =>
        {
            // A non-zero return value asks the native solver to stop, either on cancellation or
            // when reporting progress throws.
            if (token.IsCancellationRequested) return 1;
            try
            {
                // A negative iteration marks the setup phase. Later messages are throttled to
                // iteration 0 and then at most about once per second.
                if (it < 0) progress?.Invoke("3D高速計算の準備をしています（AMG）");
                else if (it == 0 || clock.Elapsed.TotalSeconds - last >= 1)
                { progress?.Invoke($"3D方程式 {it}回　残差 {error:G3}　{clock.Elapsed.TotalSeconds:F1}秒（AMG）"); last = clock.Elapsed.TotalSeconds; }
            }
            catch (Exception ex) { callbackError = ex; return 1; }
            return 0;
        });
        var x = new double[b.Length];
        var error = new StringBuilder(1024);
        // Passes 6 modes when dof is 3 and 1 otherwise. The error buffer's capacity, 1024, is
        // given as its size.
        int code = solver(b.Length, start, column, value, b, dof,
            dof == 3 ? 6 : 1, modes, inverseScale, x,
            out iterations, out residual, callback, error, error.Capacity);
        // Keeps the callback delegate from being collected while native code may still call it.
        GC.KeepAlive(callback);
        // Checks run in this order: cancellation, then a callback failure, then the native result
        // code.
        token.ThrowIfCancellationRequested();
        if (callbackError != null) throw new InvalidOperationException("解析の進捗表示を更新できませんでした。", callbackError);
        if (code != 0)
        {
            var exception = new InvalidOperationException("3D計算が精度条件に達しませんでした。拘束条件とメッシュを確認してください。");
            // The native error text is attached to the exception's Data rather than shown in the
            // message.
            exception.Data["NativeDetails"] = error.ToString();
            throw exception;
        }
        return x;
    }
}

using System.Reflection;

namespace CyneVia.Automation;

// Stands in for System.Runtime.Loader.AssemblyLoadContext, which .NET Framework 4.8 and Mono lack.
// Assemblies load into the one AppDomain (they can't be unloaded there); a context answers the
// AppDomain's resolve requests through its Load override while it is alive.
public abstract class AssemblyLoadContext {
    private readonly ResolveEventHandler resolve;
    protected AssemblyLoadContext(bool isCollectible) { resolve = (_, e) => Load(new AssemblyName(e.Name)); AppDomain.CurrentDomain.AssemblyResolve += resolve; }
    protected virtual Assembly? Load(AssemblyName name) => null;
    public Assembly LoadFromStream(Stream stream) { using var bytes = new MemoryStream(); stream.CopyTo(bytes); return Assembly.Load(bytes.ToArray()); }
    public Assembly LoadFromAssemblyPath(string path) => Assembly.LoadFrom(path);
    public void Unload() => AppDomain.CurrentDomain.AssemblyResolve -= resolve;
}

// Stands in for System.Runtime.Loader.AssemblyDependencyResolver: an add-in's dependencies are the
// DLLs beside its entry assembly.
public sealed class AssemblyDependencyResolver(string entryPath) {
    public string? ResolveAssemblyToPath(AssemblyName name) { var path = Path.Combine(Path.GetDirectoryName(entryPath)!, name.Name + ".dll"); return File.Exists(path) ? path : null; }
}

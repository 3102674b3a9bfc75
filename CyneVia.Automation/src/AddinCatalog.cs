/*
 * Finds add-in manifests in search folders, loads each add-in's assembly into its own collectible
 * load context, runs its startup registration and passes the resulting ribbon tabs to the register
 * callback. Load walks each root and its direct subfolders in sorted order, and LoadOne validates
 * one manifest and picks either the embedded sample or the external DLL, depending on
 * CustomAddinsAllowed. Every outcome goes to Statuses and to the log file. Loaded add-ins are kept
 * with their contexts so Dispose can shut them down and unload them.
 */
using System.IO;
using System.Reflection;
using System.Linq;
using System.Text.Json;
using System.Text.RegularExpressions;
using CyneVia.Api;

namespace CyneVia.Automation;

public sealed class AddinCatalog : IDisposable {
    private readonly ICadApi api;
    private readonly Action<LoadedAddin> register;
    public const string BundledSampleId = "CyneVia.Customization.Sample";
    /// <summary>
    /// Only add-ins that got through registration and the register callback are added here, so
    /// Dispose touches nothing that failed.
    /// </summary>
    private readonly List<(ICadAddin Addin, AssemblyLoadContext Context)> loaded = [];
    private readonly List<AddinStatus> statuses = [];
    /// <summary>
    /// The default delegate returns false, so until a caller replaces it every manifest takes the
    /// bundled-sample path.
    /// </summary>
    public AddinCatalog(ICadApi api, Action<LoadedAddin> register) { this.api = api; this.register = register; CustomAddinsAllowed = () => false; }
    /// <summary>
    /// Read once per LoadOne, and again on every button execution of a non-bundled add-in through
    /// LicensedCommand, so a later change also affects commands that are already registered.
    /// </summary>
    public Func<bool> CustomAddinsAllowed { get; set; }
    public IReadOnlyList<AddinStatus> Statuses => statuses;
    public static string LogFile => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "CyneVia",
        "Automation",
        "addins.log");
    /// <summary>
    /// The environment variable replaces the default list rather than adding to it. Entries are
    /// trimmed and empty ones dropped, so " a ;;b" on Windows yields ["a", "b"].
    /// </summary>
    public static string[] SearchDirectories => (Environment.GetEnvironmentVariable("CYNEVIA_ADDINS_PATH")
        ?? CyneVia.Api.LocalProtocol.AddinsDirectory)
        .Split(Path.PathSeparator).Select(entry => entry.Trim()).Where(entry => entry.Length != 0).ToArray();

    public void Load(IEnumerable<string> directories) {
        // ids is shared across all roots, so the same ID in two folders is rejected the second
        // time. paths skips a manifest reached twice through overlapping or repeated roots.
        var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase); var paths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var root in directories) {
            // Only the root and its immediate subfolders are searched. The case-insensitive sort
            // makes it predictable which duplicate ID wins. An enumeration error records the root
            // as failed, and the other roots still load.
            try { if (!Directory.Exists(root)) continue; foreach (var folder in new[] { root }.Concat(Directory.EnumerateDirectories(root)).Order(StringComparer.OrdinalIgnoreCase)) {
                var manifest = Path.GetFullPath(Path.Combine(folder, "addin.json")); if (File.Exists(manifest) && paths.Add(manifest)) LoadOne(manifest, ids);
            } } catch (Exception ex) { Record(new AddinStatus("", root, root, "failed", ex.Message)); }
        }
    }
    private void LoadOne(string path, HashSet<string> ids) {
        AddinManifest? manifest = null; AssemblyLoadContext? context = null; ICadAddin? addin = null;
        // Any exception below lands in the catch, which shuts down the add-in if it was created
        // and unloads the context. It then records "failed" with the innermost message, falling
        // back to the folder name when no manifest was parsed.
        try {
            // The size is checked before the file is read, so an oversized manifest is never
            // loaded into memory.
            if (new FileInfo(path).Length > 65536) throw new InvalidDataException("Manifest exceeds 64 KiB.");
            manifest = JsonSerializer.Deserialize<AddinManifest>(File.ReadAllText(path), LocalProtocol.Json) ?? throw new InvalidDataException("Empty manifest.");
            // The ID is reserved before the enabled and version checks, so a disabled or failing
            // manifest still blocks later ones with the same ID.
            ValidateId(manifest.Id); if (!ids.Add(manifest.Id)) throw new InvalidDataException("Duplicate add-in ID.");
            if (!manifest.Enabled) { Record(new AddinStatus(manifest.Id, manifest.Name, path, "disabled")); return; }
            if (manifest.ApiVersion != 1) throw new InvalidDataException($"API version {manifest.ApiVersion} is not supported (host: 1).");
            var directory = Path.GetDirectoryName(path)!; var dllPath = LocalFile(directory, manifest.Assembly);
            if (!dllPath.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || !File.Exists(dllPath)) throw new InvalidDataException("Assembly DLL not found.");
            // Computed once per add-in and captured by the command wrapper below; for bundled
            // add-ins the wrapper's check always passes.
            var bundled = !CustomAddinsAllowed();
            Assembly assembly;
            if (bundled) {
                // Ordinal comparisons require an exact match on ID, assembly name and entry type.
                // The DLL file must exist on disk, but the embedded resource is what gets loaded.
                if (manifest.Id != BundledSampleId || manifest.Assembly != "Customization.Sample.dll" || manifest.EntryType != "Customization.Sample.SampleAddin") {
                    Record(new AddinStatus(manifest.Id, manifest.Name, path, "license_required", "Free版は付属のAPIサンプルのみ利用できます。独自DLL・変更したサンプルには有効なSTDまたはProライセンスが必要です。 Free supports the bundled API sample only; custom add-ins require STD or Pro.")); return;
                }
                context = new BundledSampleLoadContext();
                using var stream = typeof(AddinCatalog).Assembly.GetManifestResourceStream("CyneVia.Automation.BundledSample.dll") ?? throw new InvalidDataException("Bundled API sample is missing from this CAD build.");
                assembly = context.LoadFromStream(stream);
            } else {
                context = new AddinLoadContext(dllPath); assembly = context.LoadFromAssemblyPath(dllPath);
            }
            // throwOnError makes a missing type throw into the catch instead of returning null.
            var type = assembly.GetType(manifest.EntryType, throwOnError: true)!;
            if (!typeof(ICadAddin).IsAssignableFrom(type) || type.IsAbstract) throw new InvalidDataException("EntryType must implement ICadAddin.");
            addin = (ICadAddin)Activator.CreateInstance(type)!; var context2 = new RegistrationContext(api, directory);
            // Sealing right after OnStartup makes any later RegisterTab call throw.
            addin.OnStartup(context2); context2.Seal();
            // Each button command is wrapped in a LicensedCommand. Records are rebuilt with
            // with-expressions, leaving the registered tabs unchanged.
            var tabs = context2.Tabs.Select(tab => tab with {
                Panels = tab.Panels.Select(panel => panel with {
                    Buttons = panel.Buttons.Select(button => button with {
                        Command = new LicensedCommand(button.Command, () => bundled || CustomAddinsAllowed())
                    }).ToArray()
                }).ToArray()
            }).ToArray();
            // register runs before the add-in is tracked. If register throws, the catch shuts the
            // add-in down and unloads its context.
            register(new LoadedAddin(manifest.Id, manifest.Name, directory, tabs));
            loaded.Add((addin, context));
            Record(new AddinStatus(manifest.Id, manifest.Name, path, "loaded", bundled ? "Free: 配布時のサンプルを実行します。外部DLLの変更は反映されません。 / Using the built-in sample; external DLL edits are not executed." : null));
        } catch (Exception ex) { try { addin?.OnShutdown(); } catch { } context?.Unload(); Record(new AddinStatus(manifest?.Id ?? "", manifest?.Name ?? Path.GetFileName(Path.GetDirectoryName(path)), path, "failed", ex.GetBaseException().Message)); }
    }
    /// <summary>
    /// Resolves a relative path and requires the result to stay inside directory. This is also used
    /// for icon paths during registration.
    /// </summary>
    public static string LocalFile(string directory, string relativePath) {
        if (string.IsNullOrWhiteSpace(relativePath) || Path.IsPathRooted(relativePath)) throw new InvalidDataException("Use a file path relative to the add-in directory.");
        // The trailing separator stops a sibling such as "C:\a\x2" from matching root "C:\a\x".
        // "..\y\z.dll" from "C:\a\x" resolves to "C:\a\y\z.dll" and is rejected.
        var root = Path.GetFullPath(directory) + Path.DirectorySeparatorChar; var full = Path.GetFullPath(Path.Combine(directory, relativePath));
        if (!full.StartsWith(root, StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("File must be inside the add-in directory.");
        return full;
    }
    /// <summary>
    /// The first character must be alphanumeric, followed by up to 127 more, for 128 at most. \A
    /// and \z stop a trailing newline from matching.
    /// </summary>
    private static void ValidateId(string id) { if (id is null || !Regex.IsMatch(id, @"\A[a-zA-Z0-9][a-zA-Z0-9._-]{0,127}\z")) throw new InvalidDataException("IDs must contain 1..128 letters, digits, dots, underscores or hyphens."); }
    private void Record(AddinStatus status) { statuses.Add(status); Log($"{status.State}: {status.Name} [{status.Id}] {status.Error}"); }
    /// <summary>
    /// Past 2,000,000 bytes the log is moved to ".previous", overwriting the older copy. IO and
    /// access errors are swallowed so that logging never fails a load.
    /// </summary>
    public static void Log(string message) { try { Directory.CreateDirectory(Path.GetDirectoryName(LogFile)!); if (File.Exists(LogFile) && new FileInfo(LogFile).Length > 2_000_000) File.Move(LogFile, LogFile + ".previous", overwrite: true); File.AppendAllText(LogFile, $"{DateTimeOffset.Now:O} {message}{Environment.NewLine}"); } catch (IOException) { } catch (UnauthorizedAccessException) { } }
    /// <summary>
    /// Shuts down in reverse load order. A shutdown exception is logged, and the context is still
    /// unloaded.
    /// </summary>
    public void Dispose() { foreach (var item in loaded.AsEnumerable().Reverse()) { try { item.Addin.OnShutdown(); } catch (Exception ex) { Log("Shutdown: " + ex); } item.Context.Unload(); } loaded.Clear(); }

    private sealed class RegistrationContext(ICadApi api, string directory) : IAddinContext {
        /// <summary>
        /// One ID set covers tabs, panels and buttons, so a tab and a button cannot share an ID.
        /// </summary>
        private bool sealedRegistration; private readonly HashSet<string> ids = new(StringComparer.OrdinalIgnoreCase);
        public ICadApi Api => api; public string AddinDirectory => directory; public List<RibbonTab> Tabs { get; } = [];
        public void Seal() => sealedRegistration = true;
        public void RegisterTab(RibbonTab tab) {
            if (sealedRegistration) throw new InvalidOperationException("Register tabs only during OnStartup.");
            // Tabs.Count is checked before adding, so the eleventh tab throws. Each tab needs 1 to
            // 20 panels.
            if (Tabs.Count >= 10 || tab.Panels is null || tab.Panels.Length is < 1 or > 20) throw new InvalidDataException("Invalid tab/panel count.");
            Check(tab.Id, tab.Text);
            foreach (var panel in tab.Panels) { Check(panel.Id, panel.Text); if (panel.Buttons is null || panel.Buttons.Length is < 1 or > 50) throw new InvalidDataException("Invalid button count.");
                foreach (var button in panel.Buttons) { Check(button.Id, button.Text); ArgumentNullException.ThrowIfNull(button.Command); if (button.SmallIconPath is not null) AddinCatalog.LocalFile(directory, button.SmallIconPath); if (button.LargeIconPath is not null) AddinCatalog.LocalFile(directory, button.LargeIconPath); } }
            // Copying the arrays keeps later changes the add-in makes to its own arrays out of the
            // registered tabs.
            Tabs.Add(tab with { Panels = tab.Panels.Select(p => p with { Buttons = p.Buttons.ToArray() }).ToArray() });
        }
        private void Check(string id, string label) { AddinCatalog.ValidateId(id); if (!ids.Add(id)) throw new InvalidDataException("Duplicate registration ID: " + id); if (string.IsNullOrWhiteSpace(label) || label.Length > 100) throw new InvalidDataException("Labels must contain 1..100 characters."); }
    }
    private sealed class AddinLoadContext(string entryPath) : AssemblyLoadContext(isCollectible: true) {
        private readonly AssemblyDependencyResolver resolver = new(entryPath);
        /// <summary>
        /// Returning the host's API assembly keeps ICadAddin the same type on both sides. Other
        /// dependencies come from the resolver for the entry DLL, and a null result falls back to
        /// the default context.
        /// </summary>
        protected override Assembly? Load(AssemblyName name) { var host = typeof(ICadAddin).Assembly; if (name.Name == host.GetName().Name) return host; var path = resolver.ResolveAssemblyToPath(name); return path is null ? null : LoadFromAssemblyPath(path); }
    }
    private sealed class BundledSampleLoadContext() : AssemblyLoadContext(isCollectible: true) {
        /// <summary>
        /// Only the API assembly is redirected. Every other reference falls back to the default
        /// context.
        /// </summary>
        protected override Assembly? Load(AssemblyName name) => name.Name == typeof(ICadAddin).Assembly.GetName().Name ? typeof(ICadAddin).Assembly : null;
    }
    private sealed class LicensedCommand(IAddinCommand command, Func<bool> allowed) : IAddinCommand {
        /// <summary>
        /// The check runs on every execution, and a denied call throws synchronously rather than
        /// returning a faulted task.
        /// </summary>
        public Task<CommandResult> ExecuteAsync(ICadApi api, CancellationToken cancellationToken) => allowed()
            ? command.ExecuteAsync(api, cancellationToken)
            : throw new CadApiException("license_required", "独自DLLの実行には有効なSTDまたはProライセンスが必要です。 Custom add-ins require an active STD or Pro license.");
    }
}

using CyneVia.Api;

namespace CyneVia.Automation;

/// <summary>An add-in that started, with the ribbon tabs it registered (its buttons already licence-wrapped).</summary>
public sealed record LoadedAddin(string Id, string Name, string Directory, RibbonTab[] Tabs);

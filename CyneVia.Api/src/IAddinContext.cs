namespace CyneVia.Api;

/// <summary>Context supplied to a trusted Ribbon add-in during startup.</summary>
public interface IAddinContext
{
    ICadApi Api { get; }
    string AddinDirectory { get; }
    /// <summary>
    /// Tabs can only be registered through this context, which is handed to the add-in in
    /// OnStartup.
    /// </summary>
    void RegisterTab(RibbonTab tab);
}

/// <summary>Command implemented entirely inside a trusted add-in process.</summary>
public interface IAddinCommand
{
    /// <summary>
    /// The token should be observed so that a cancelled command stops inside the add-in process.
    /// </summary>
    System.Threading.Tasks.Task<CommandResult> ExecuteAsync(ICadApi api, System.Threading.CancellationToken cancellationToken);
}

/// <summary>A trusted Ribbon add-in.</summary>
public interface ICadAddin
{
    void OnStartup(IAddinContext context);
    void OnShutdown();
}

using CyneVia.Api;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi,
    ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
}

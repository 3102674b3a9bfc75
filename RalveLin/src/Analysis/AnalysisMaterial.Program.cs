using System.Text.Json.Serialization;
namespace RalveLin.Analysis;

public sealed partial class AnalysisMaterial
{
    /// <summary>The name shown in lists: a preset's translated name while the material keeps its preset id and name.</summary>
    [JsonIgnore] public string DisplayName => MaterialPresets.DisplayName(this);

    /// <summary>
    /// True for the material stored with a saved study: it is offered as an extra choice besides the catalog, so it
    /// stays selectable whatever the catalog now holds.
    /// </summary>
    [JsonIgnore] public bool IsStudySnapshot { get; set; }
}

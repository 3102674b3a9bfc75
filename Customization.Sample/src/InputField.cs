/*
 * Describes one dialog input; Choices or Minimum pick its control kind.
 */
namespace Customization.Sample;
public sealed record InputField(
    string Key,
    string Label,
    string Value,
    string[]? Choices = null,
    decimal? Minimum = null,
    decimal Maximum = 1000000,
    int Decimals = 3);

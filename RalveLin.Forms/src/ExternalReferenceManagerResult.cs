namespace RalveLin.Forms;

/// <summary>
/// What the external reference manager hands back to its caller: a file to attach, and how.
/// </summary>
public sealed class ExternalReferenceManagerResult
{
    public string AttachFileName { get; set; } = "";

    public ExternalReferenceAttachmentType AttachmentType { get; set; }
}

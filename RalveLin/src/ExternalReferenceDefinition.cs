using System;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// An external reference of a project: a block definition whose contents are read from another
    /// drawing file. Block references place it like any block; unloading empties it until it is
    /// reloaded.
    /// </summary>
    [Serializable]
    public class ExternalReferenceDefinition : Block
    {
        /// <summary>The referenced drawing, absolute or relative to the project's folder.</summary>
        public string SourcePath { get; set; } = string.Empty;
        public ExternalReferenceAttachmentType AttachmentType { get; set; }
        public bool IsLoaded { get; set; }
        /// <summary>Why the last load failed (null after a successful one).</summary>
        public string LastError { get; set; }
        /// <summary>The write time of the file when it was last loaded, to see that it changed since.</summary>
        public DateTime LoadedWriteTimeUtc { get; set; }
    }
}

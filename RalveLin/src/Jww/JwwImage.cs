using System;

namespace RalveLin.Jww
{
    /// <summary>
    /// An image stored in a JWW file: its name and the bytes of the file.
    /// </summary>
    [Serializable]
    public sealed class JwwImage
    {
        public string Name { get; set; } = string.Empty;
        public byte[] Data { get; set; } = new byte[0];
    }
}

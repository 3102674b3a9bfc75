// Stands in for ACadSharp.IO.DxfWriter (ACadSharp is not served here): writes a CadDocument as DXF text
// to a stream. The writing itself comes with the exchange-format issue.
using System;
using System.Collections.Generic;
using System.IO;

namespace ACadSharp.IO
{
    /// <summary>
    /// Options of the DXF writer.
    /// </summary>
    public class DxfWriterConfiguration
    {
        private readonly List<string> headerVariables = new List<string>();

        /// <summary>Whether the evaluation graphs of dynamic blocks are written.</summary>
        public bool WriteDynamicBlockData { get; set; }
        /// <summary>The header variables written besides the required ones.</summary>
        public IReadOnlyList<string> HeaderVariables
        {
            get { return headerVariables; }
        }
        /// <summary>
        /// Adds a header variable (e.g. "$DIMSCALE") to be written.
        /// </summary>
        public void AddHeaderVariable(string name)
        {
            if (!headerVariables.Contains(name)) headerVariables.Add(name);
        }
    }

    /// <summary>
    /// Writes a document as DXF.
    /// </summary>
    public class DxfWriter : IDisposable
    {
        private readonly Stream stream;
        private readonly CadDocument document;
        private readonly bool binary;

        public DxfWriter(Stream stream, CadDocument document, bool binary)
        {
            this.stream = stream ?? throw new ArgumentNullException(nameof(stream));
            this.document = document ?? throw new ArgumentNullException(nameof(document));
            this.binary = binary;
        }
        public DxfWriterConfiguration Configuration { get; } = new DxfWriterConfiguration();
        /// <summary>
        /// Writes the document to the stream.
        /// </summary>
        public void Write()
        {
            throw new NotImplementedException();
        }
        public void Dispose()
        {
            stream.Flush();
        }
    }
}

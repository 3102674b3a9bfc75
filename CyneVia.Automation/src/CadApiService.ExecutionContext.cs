using CyneVia.Api;
using RalveLin.GeoObject;

namespace CyneVia.Automation;

public sealed partial class CadApiService
{
    /// <summary>
    /// The request and its decoded source objects inside the worker; lookups and subobject checks
    /// are those of OperationSources.
    /// </summary>
    private sealed class ExecutionContext
    {
        public OperationRequest request;
        public Dictionary<string, IGeoObject> objects;
        private OperationSources Sources => new() { objects = objects, request = request };
        public IGeoObject Get(string id) => Sources.Source(id);
        public Solid Solid(string id) => Sources.SolidOf(id);
        /// <summary>A curve or path source, as a new path (the source is left unchanged).</summary>
        public RalveLin.GeoObject.Path Curve(string id) => Sources.PathOf(id);
        public RalveLin.GeoObject.Edge[] Edges(string id, SubobjectRef[] references) => Sources.Edges(id, references);
        public Face[] Faces(string id, SubobjectRef[] references) => Sources.Faces(id, references);
        public T Require<T>(SubobjectRef reference, string parent = null) where T : class => Sources.Subobject<T>(reference, parent);
    }
}

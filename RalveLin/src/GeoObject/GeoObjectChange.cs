namespace RalveLin.GeoObject
{
    /// <summary>
    /// Describes a change of a GeoObject: which property or method changed it, and the undo step.
    /// </summary>
    public class GeoObjectChange : ReversibleChange
    {
        private readonly IGeoObject changedObject;
        private readonly bool onlyAttributeChanged;

        /// <summary>
        /// A change of the object's geometry: undone by copying the geometry of the saved clone back.
        /// </summary>
        public GeoObjectChange(IGeoObject changedObject, IGeoObject savedCopy, string methodOrPropertyName)
            : base(changedObject, "CopyGeometry", savedCopy)
        {
            this.changedObject = changedObject;
            MethodOrPropertyName = methodOrPropertyName;
        }

        /// <summary>
        /// A change of an attribute (layer, colour ...): undone by setting the property to the old value.
        /// </summary>
        public GeoObjectChange(IGeoObject changedObject, string propertyName, object oldValue)
            : base(changedObject, propertyName, oldValue)
        {
            this.changedObject = changedObject;
            MethodOrPropertyName = propertyName;
            onlyAttributeChanged = true;
        }

        public IGeoObject ChangedObject => changedObject;

        public string MethodOrPropertyName { get; }

        /// <summary>True when only an attribute (not the geometry) changed.</summary>
        public bool OnlyAttributeChanged => onlyAttributeChanged;
    }
}

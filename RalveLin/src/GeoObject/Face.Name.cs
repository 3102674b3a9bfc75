namespace RalveLin.GeoObject
{
    public partial class Face
    {
        /// <summary>
        /// The name of the face (exchange formats carry it).
        /// </summary>
        public string Name
        {
            get => name;
            set => name = value;
        }
    }
}

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Every object of the model can go into an octtree (callers such as SvgCadExchange take its extent through
    /// IOctTreeInsertable); the members are the ones IGeoObjectImpl already has.
    /// </summary>
    public abstract partial class IGeoObjectImpl : IOctTreeInsertable
    {
    }
}

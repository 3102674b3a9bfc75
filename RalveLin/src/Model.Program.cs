namespace RalveLin
{
    public partial class Model
    {
        /// <summary>
        /// Drops the cached display lists, so the objects are drawn anew (e.g. with a changed transparency).
        /// </summary>
        public void ClearDisplayLists()
        {
            InvalidateDisplayLists();
        }
    }
}

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// A title line between the inputs in the properties explorer; takes no value.
        /// </summary>
        public class SeparatorInput : InputObject
        {
            public SeparatorInput(string resourceId) : base(resourceId)
            {
                Optional = true;
                ReadOnly = true;
                ManualSelectionOnly = true;
            }
        }
    }
}

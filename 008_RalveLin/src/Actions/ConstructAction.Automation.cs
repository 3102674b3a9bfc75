using System;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Tells the user interface that the shown values of the inputs changed (e.g. a hint text): the prompt and the
        /// input display read them again.
        /// </summary>
        public void RefreshDependantProperties()
        {
            CurrentInputChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}

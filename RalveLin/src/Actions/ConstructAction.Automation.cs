using System;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Tells the user interface that the shown values of the inputs changed (e.g. a hint text): the prompt and the
        /// input display read them again. Called while <see cref="OnDone"/> runs, it tells why an entry was refused: the
        /// action stays for the next one.
        /// </summary>
        public void RefreshDependantProperties()
        {
            inputRefused = true;
            RefreshInputs();
            CurrentInputChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}

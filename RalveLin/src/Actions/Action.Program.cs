namespace RalveLin.Actions
{
    public abstract partial class Action
    {
        /// <summary>
        /// The string table id (category StatusInfo) of the prompt this action shows in the status bar as a whole;
        /// null when the action has no prompt of its own (a construct action then shows the prompt of its current input).
        /// </summary>
        public virtual string StatusPromptResourceId => null;
    }
}

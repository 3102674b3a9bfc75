using System;
using System.ComponentModel;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Description of a property in a property grid, translated by <see cref="DialogText"/>.
    /// </summary>
    [AttributeUsage(AttributeTargets.All)]
    public sealed class LocalizedDescriptionAttribute : DescriptionAttribute
    {
        public LocalizedDescriptionAttribute(string text) : base(text)
        {
        }

        public override string Description => DialogText.Get(DescriptionValue);
    }
}

using System;
using System.ComponentModel;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Category of a property in a property grid, translated by <see cref="DialogText"/>.
    /// </summary>
    [AttributeUsage(AttributeTargets.All)]
    public sealed class LocalizedCategoryAttribute : CategoryAttribute
    {
        public LocalizedCategoryAttribute(string category) : base(category)
        {
        }

        protected override string GetLocalizedString(string value)
        {
            return DialogText.Get(value);
        }
    }
}

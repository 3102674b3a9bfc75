using System;
using System.ComponentModel;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Display name of a property in a property grid, translated by <see cref="DialogText"/>.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Class | AttributeTargets.Method | AttributeTargets.Event)]
    public sealed class LocalizedDisplayNameAttribute : DisplayNameAttribute
    {
        public LocalizedDisplayNameAttribute(string text) : base(text)
        {
        }

        public override string DisplayName => DialogText.Get(DisplayNameValue);
    }
}

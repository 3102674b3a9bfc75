/*
 * Gives the entries of the properties explorer their shared behaviour: a label looked up by
 * resource id unless set directly, the page the entry is on and the frame it works in. Added
 * stores the page and Removed clears it. While a page is stored, Refresh and SetFocus forward to
 * it; otherwise they do nothing. The virtual Value, Flags, SubItems, ContextMenu and edit
 * callbacks default to empty, and subclasses override the ones they use.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// Base of the entries of the properties explorer. The label comes from the string table by
    /// the resource id unless <see cref="LabelText"/> is set.
    /// </summary>
    public abstract class PropertyEntryImpl : IShowProperty
    {
        protected string resourceIdInternal;
        protected IPropertyPage propertyPage;
        private string labelText;

        protected PropertyEntryImpl()
        {
        }

        protected PropertyEntryImpl(IFrame frame)
        {
            Frame = frame;
        }

        protected PropertyEntryImpl(string resourceId)
        {
            resourceIdInternal = resourceId;
        }

        protected PropertyEntryImpl(IFrame frame, string resourceId) : this(frame)
        {
            resourceIdInternal = resourceId;
        }

        public IFrame Frame { get; protected set; }
        public string ResourceId => resourceIdInternal;
        public virtual string Label => LabelText;
        public virtual string LabelText
        {
            get
            {
                if (labelText != null) return labelText;
                // For the resource id "X" the label is the string "X.Label"; without a resource id
                // it is empty.
                return resourceIdInternal == null ? string.Empty : StringTable.GetString(resourceIdInternal + ".Label");
            }
            set { labelText = value; }
        }
        public virtual string Value => null;
        public virtual PropertyEntryType Flags => PropertyEntryType.None;
        public virtual bool ReadOnly { get; set; }
        /// <summary>
        /// Builds a new empty array on each call, so no array is shared between calls.
        /// </summary>
        public virtual IPropertyEntry[] SubItems => new IPropertyEntry[0];
        public virtual MenuWithHandler[] ContextMenu => null;
        public IPropertyPage PropertyPage => propertyPage;
        public IPropertyEntry Parent { get; set; }

        public virtual void Added(IPropertyPage propertyPage)
        {
            this.propertyPage = propertyPage;
            // An entry built without a frame takes the page's frame here; a frame given in the
            // constructor is kept.
            if (Frame == null && propertyPage != null) Frame = propertyPage.Frame;
        }

        public virtual void Removed(IPropertyPage propertyPage)
        {
            // A frame taken from the page stays set after removal.
            this.propertyPage = null;
        }

        public virtual void Opened(bool isOpen) { }
        public virtual void Selected(IPropertyEntry previousSelected) { }
        public virtual void UnSelected(IPropertyEntry nowSelected) { }
        public virtual void StartEdit(bool editValue) { }
        public virtual void EndEdit(bool aborted, bool modified, string newValue) { }

        public virtual void SetFocus()
        {
            propertyPage?.SelectEntry(this);
        }

        /// <summary>Shows the current value again.</summary>
        public virtual void Refresh()
        {
            propertyPage?.Refresh(this);
        }

        /// <summary>The entries of both arrays, one after the other (a null array counts as empty).</summary>
        public static IPropertyEntry[] Concat(IPropertyEntry[] first, IPropertyEntry[] second)
        {
            // For example, [a] and null give [a]; ToArray always returns a new array.
            return (first ?? new IPropertyEntry[0]).Concat(second ?? new IPropertyEntry[0]).ToArray();
        }
    }
}

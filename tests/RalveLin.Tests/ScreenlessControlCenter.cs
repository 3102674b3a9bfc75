/*
 * Keeps property pages in memory by title so tests can read what a command puts into the
 * properties explorer. AddPropertyPage creates a page the first time a title is asked for and
 * returns that same page afterwards, while GetPropertyPage gives null for an unknown title.
 * Display calls such as Refresh, SelectEntry or HidePropertyPage do nothing.
 */
using System.Collections.Generic;
using RalveLin.UserInterface;

namespace RalveLin.Tests;

/// <summary>A properties explorer without a screen: it keeps the entries of its pages.</summary>
public sealed class ScreenlessControlCenter : IControlCenter
{
    public readonly Dictionary<string, Page> Pages = new();
    /// <summary>
    /// The icon id is not stored, so a second call with the same title and another icon still
    /// returns the first page.
    /// </summary>
    public IPropertyPage AddPropertyPage(string titleId, int iconId) => Pages.TryGetValue(titleId, out Page p) ? p : Pages[titleId] = new Page();
    public IPropertyPage GetPropertyPage(string titleId) => Pages.TryGetValue(titleId, out Page p) ? p : null;
    public IPropertyPage ActivePropertyPage => null;
    public bool ShowPropertyPage(string titleId) => Pages.ContainsKey(titleId);
    public void HidePropertyPage(string titleId) { }
    public void RemovePropertyPage(string titleId) => Pages.Remove(titleId);

    public sealed class Page : IPropertyPage
    {
        public readonly List<IPropertyEntry> Entries = new();
        public IFrame Frame => null;
        /// <summary>
        /// Added runs after the entry is already in Entries, so an entry reacting to Added finds
        /// itself on the page.
        /// </summary>
        public void Add(IPropertyEntry entry, bool showOpen) { Entries.Add(entry); entry.Added(this); }
        public void Remove(IPropertyEntry entry) => Entries.Remove(entry);
        public void Clear() => Entries.Clear();
        public void Refresh(IPropertyEntry entry) { }
        public void OpenSubEntries(IPropertyEntry entry, bool open) { }
        public void StartEditLabel(IPropertyEntry entry) { }
        public void MakeVisible(IPropertyEntry entry) { }
        public void SelectEntry(IPropertyEntry entry) { }
        public IPropertyEntry GetCurrentSelection() => null;
    }
}

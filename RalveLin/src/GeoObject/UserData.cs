/*
 * Keeps named values in a dictionary keyed by name: the indexer and Add store, GetData and
 * ContainsData read, and Clone or CloneFrom build a separate copy. Values implementing
 * IManageUserData take part in both paths, because they are told when a new value replaces them
 * and they supply their own clone.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Named values attached to an object (a GeoObject, a project, a 2D curve ...).
    /// </summary>
    [Serializable]
    public class UserData
    {
        /// <summary>
        /// Keys use the dictionary's default string comparer, so names are case sensitive.
        /// </summary>
        private readonly Dictionary<string, object> data = new Dictionary<string, object>();

        public object this[string name]
        {
            get { return GetData(name); }
            // Setting goes through Add, so a replaced managed value is notified here as well.
            set { Add(name, value); }
        }

        /// <summary>
        /// The names of all entries.
        /// </summary>
        public string[] AllItems
        {
            get { return data.Keys.ToArray(); }
        }

        public void Add(string name, object value)
        {
            // Overriding is called only when both the stored and the new value implement
            // IManageUserData; in every other case the old value is dropped silently. A null name
            // makes the dictionary throw ArgumentNullException.
            if (data.TryGetValue(name, out object existing) && existing is IManageUserData managed && value is IManageUserData newValue)
            {
                managed.Overriding(newValue);
            }
            data[name] = value;
        }

        /// <summary>
        /// Adds (overrides) all entries of the other user data.
        /// </summary>
        public void Add(UserData other)
        {
            if (other == null) return;
            foreach (KeyValuePair<string, object> item in other.data) Add(item.Key, item.Value);
        }

        public object GetData(string name)
        {
            // A missing name, a null name and an entry stored as null all return null;
            // ContainsData tells them apart.
            if (name != null && data.TryGetValue(name, out object value)) return value;
            return null;
        }

        public bool ContainsData(string name)
        {
            return name != null && data.ContainsKey(name);
        }

        public bool Contains(string name)
        {
            return ContainsData(name);
        }

        public void Remove(string name)
        {
            if (name != null) data.Remove(name);
        }

        public void RemoveUserData(string name)
        {
            Remove(name);
        }

        /// <summary>
        /// Replaces the entries by copies of the entries of the other user data.
        /// </summary>
        public void CloneFrom(UserData other)
        {
            data.Clear();
            if (other == null) return;
            // Values are copied through CloneValue, whereas Add(UserData) shares the other's
            // values and calls Overriding.
            foreach (KeyValuePair<string, object> item in other.data) data[item.Key] = CloneValue(item.Value);
        }

        public UserData Clone()
        {
            UserData res = new UserData();
            res.CloneFrom(this);
            return res;
        }

        private static object CloneValue(object value)
        {
            if (value is IManageUserData managed) return managed.Clone();
            // string is excluded since its Clone returns the same instance; values of any other
            // type are shared by reference between both copies.
            if (value is ICloneable cloneable && !(value is string)) return cloneable.Clone();
            return value;
        }
    }
}

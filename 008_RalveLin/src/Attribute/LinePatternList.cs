using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's line patterns.
    /// </summary>
    [Serializable]
    public class LinePatternList : AttributeList<LinePattern>
    {
        private bool currentByLayer;
        private bool currentByBlock;

        public bool CurrentByLayer
        {
            get => currentByLayer;
            set { currentByLayer = value; if (value) currentByBlock = false; OnDidModify(); }
        }

        public bool CurrentByBlock
        {
            get => currentByBlock;
            set { currentByBlock = value; if (value) currentByLayer = false; OnDidModify(); }
        }

        /// <summary>The pattern with this name; a new one with the given strokes when there is none.</summary>
        public LinePattern CreateOrFind(string name, params double[] pattern)
        {
            LinePattern found = Find(name);
            if (found == null)
            {
                found = new LinePattern(name, pattern);
                Add(found);
            }
            return found;
        }
    }
}

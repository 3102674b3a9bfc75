namespace RalveLin
{
    /// <summary>
    /// What a pick in a view finds. Some callers use other spellings of the same mode; they are
    /// kept as aliases.
    /// </summary>
    public enum PickMode
    {
        /// <summary>Whole objects of the model (blocks as a whole).</summary>
        normal,
        /// <summary>Only edges of solids and shells.</summary>
        onlyEdges,
        /// <summary>Only faces of solids and shells.</summary>
        onlyFaces,
        /// <summary>The one face nearest to the viewer.</summary>
        singleFace,
        /// <summary>The one edge nearest to the mouse.</summary>
        singleEdge,
        /// <summary>Children of blocks instead of the blocks.</summary>
        children,
        /// <summary>Curves only, without building faces of solids.</summary>
        lightweightCurves,
        /// <summary>Solids and shells as a whole.</summary>
        colBREPs,
        /// <summary>Faces and curves.</summary>
        colFacesCurves,
        /// <summary>The one object nearest to the viewer.</summary>
        single,
        Normal = normal,
        Standard = normal,
        PickMethod = normal,
        Face = onlyFaces,
        exacltyOn = onlyFaces,
        PickOne = single
    }
}

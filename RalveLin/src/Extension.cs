/*
 * Checks whether a face stored as a key in a face-to-faces map is matched edge by edge by the
 * faces mapped to it. Each edge of the face must equal, within a tolerance, an edge joining the
 * same two vertices that belongs to a mapped face.
 */
using System.Collections.Generic;
using System.ComponentModel.Design.Serialization;
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.LinearAlgebra.Double;
using Wintellect.PowerCollections;

using ACadSharp;
using static System.Net.Mime.MediaTypeNames;

using ACadSharp.Entities;

namespace RalveLin
{
    public static class Extension
    {
        public static bool ContainsSameFace(this Dictionary<Face, Set<Face>> dict, Face face, double precision)
        {
            // Returns false when the face is not a key; if it is a key but has no edges, the edge
            // loop never runs and the result is true.
            if (dict.TryGetValue(face, out var value))
            {
                var aEdgeSet = face.AllEdgesSet;

                Set<Vertex> aVS = new Set<Vertex>();
                foreach(var e in aEdgeSet)
                {
                    aVS.Add(e.Vertex1);
                    aVS.Add(e.Vertex2);
                }

                Set<Vertex> vS = new Set<Vertex>();
                Set<Edge> edgeS = new Set<Edge>();
                // Pools the edges of every mapped face so each candidate edge needs only one
                // membership test.
                foreach (var f in value)
                {
                    vS.AddMany(f.Vertices);
                    edgeS.AddMany(f.Edges);
                }

                foreach(var e in aEdgeSet)
                {
                    var find = false;
                    // Only edges of the mapped faces that join these two vertices are compared.
                    foreach(var eedge in Vertex.ConnectingEdges(e.Vertex1, e.Vertex2))
                    {
                        if(edgeS.Contains(eedge) && BRepOperation.SameEdge(e, eedge, precision))
                        {
                            find = true;
                            break;
                        }
                    }
                    // One unmatched edge is enough to reject the face.
                    if (!find) return false;
                }
                return true;
            }
            return false;
        }    
    }
}

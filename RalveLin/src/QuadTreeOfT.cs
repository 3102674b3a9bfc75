/*
 * Indexes objects in a square region of nodes that split into four quadrants, down to depth 16. An
 * object goes into every leaf its HitTest accepts, so a query collects the overlapping leaves into
 * a HashSet to drop duplicates and then tests each candidate exactly. Adding an extent outside the
 * root makes Grow double the root toward it and re-insert every stored object.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// A 2D spatial index: the rectangle of the tree is split into four when a node holds too many
    /// objects. An object is kept in every leaf whose rectangle it touches. The tree grows when an
    /// object outside its rectangle is added.
    /// </summary>
    public class QuadTree<T> where T : IQuadTreeInsertable
    {
        private class Node
        {
            public BoundingRect rect;
            public int depth;
            public List<T> list = new List<T>();
            public Node[] subNodes;
        }

        private const int maxDepth = 16;
        private const int maxListCount = 8;
        private Node root;

        public QuadTree()
        {
        }

        public QuadTree(BoundingRect extent)
        {
            // An empty extent leaves the root unset for the first added object to decide.
            if (!extent.IsEmpty()) root = new Node { rect = Square(extent) };
        }

        private static BoundingRect Square(BoundingRect r)
        {
            // Width 4 and height 2 give half = 2 * 1.01 = 2.02 around centre (2, 1), so the square
            // is (-0.02, -1.02) to (4.02, 3.02); the 1e-6 floor keeps a point from giving a
            // zero-size square.
            double half = Math.Max(Math.Max(r.Width, r.Height) / 2.0, 1e-6) * 1.01;
            double cx = (r.Left + r.Right) / 2.0, cy = (r.Bottom + r.Top) / 2.0;
            return new BoundingRect(cx - half, cy - half, cx + half, cy + half);
        }

        public void AddObject(T objectToAdd)
        {
            BoundingRect ext = objectToAdd.GetExtent();
            if (root == null) root = new Node { rect = Square(ext.IsEmpty() ? new BoundingRect(0.0, 0.0, 1.0, 1.0) : ext) };
            // Each Grow doubles the side, so at most 64 rounds run before the object is added.
            for (int i = 0; i < 64 && !ext.IsEmpty() && !root.rect.Contains(ext); ++i) Grow(ext);
            Add(root, objectToAdd);
        }

        private void Grow(BoundingRect toContain)
        {
            BoundingRect r = root.rect;
            double size = r.Right - r.Left;
            // The root grows toward the object's side: (0,0)-(1,1) and an object at x = -3, y =
            // 0.5 give (-1,0)-(1,2), then (-3,0)-(1,4).
            double left = toContain.Left < r.Left ? r.Left - size : r.Left;
            double bottom = toContain.Bottom < r.Bottom ? r.Bottom - size : r.Bottom;
            // Gathered before the root is replaced, since the old nodes are reachable only from
            // it.
            T[] all = GetAll();
            root = new Node { rect = new BoundingRect(left, bottom, left + 2 * size, bottom + 2 * size) };
            foreach (T obj in all) Add(root, obj);
        }

        private void Add(Node n, T obj)
        {
            if (n.subNodes == null)
            {
                // A leaf splits only when it already holds 8 objects and is above depth 16; the
                // new object then descends into the children.
                if (n.depth >= maxDepth || n.list.Count < maxListCount)
                {
                    n.list.Add(obj);
                    return;
                }
                Split(n);
            }
            foreach (Node sub in n.subNodes)
            {
                BoundingRect r = sub.rect;
                // Copied to a local so the ref argument cannot change the node's rectangle.
                if (obj.HitTest(ref r, false)) Add(sub, obj);
            }
        }

        private void Split(Node n)
        {
            BoundingRect r = n.rect;
            double xm = (r.Left + r.Right) / 2.0, ym = (r.Bottom + r.Top) / 2.0;
            n.subNodes = new Node[]
            {
                new Node { rect = new BoundingRect(r.Left, r.Bottom, xm, ym), depth = n.depth + 1 },
                new Node { rect = new BoundingRect(xm, r.Bottom, r.Right, ym), depth = n.depth + 1 },
                new Node { rect = new BoundingRect(r.Left, ym, xm, r.Top), depth = n.depth + 1 },
                new Node { rect = new BoundingRect(xm, ym, r.Right, r.Top), depth = n.depth + 1 }
            };
            List<T> toDistribute = n.list;
            // The node becomes inner with an empty list; each old object moves into every child it
            // hits.
            n.list = new List<T>();
            foreach (T obj in toDistribute)
            {
                foreach (Node sub in n.subNodes)
                {
                    BoundingRect sr = sub.rect;
                    if (obj.HitTest(ref sr, false)) sub.list.Add(obj);
                }
            }
        }

        /// <summary>
        /// The objects that touch the rectangle.
        /// </summary>
        public T[] GetObjectsFromRect(BoundingRect rect)
        {
            HashSet<T> res = new HashSet<T>();
            if (root != null) Collect(root, rect, res);
            // This exact test drops candidates that share a leaf with the rectangle but miss it.
            return res.Where(obj => obj.HitTest(ref rect, false)).ToArray();
        }

        private static void Collect(Node n, BoundingRect rect, HashSet<T> res)
        {
            if (BoundingRect.Disjoint(n.rect, rect)) return;
            if (n.subNodes == null)
            {
                foreach (T obj in n.list) res.Add(obj);
            }
            else
            {
                foreach (Node sub in n.subNodes) Collect(sub, rect, res);
            }
        }

        private T[] GetAll()
        {
            HashSet<T> res = new HashSet<T>();
            if (root != null) CollectAll(root, res);
            return res.ToArray();
        }

        private static void CollectAll(Node n, HashSet<T> res)
        {
            if (n.subNodes == null) foreach (T obj in n.list) res.Add(obj);
            else foreach (Node sub in n.subNodes) CollectAll(sub, res);
        }
    }
}

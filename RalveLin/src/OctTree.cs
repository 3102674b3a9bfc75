using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// A spatial index of IOctTreeInsertable objects: the cube of the tree is split into eight
    /// sub cubes when a node holds too many objects (SplitNode decides). An object is kept in every
    /// leaf whose cube it touches.
    /// </summary>
    public class OctTree<T> where T : IOctTreeInsertable
    {
        /// <summary>
        /// A node of the tree: a leaf holds a list of objects, an inner node eight sub nodes.
        /// </summary>
        public class Node<TNode> where TNode : IOctTreeInsertable
        {
            public BoundingCube cube;
            public int deepth;
            public List<TNode> list;
            public Node<TNode>[] subNodes;

            public Node(BoundingCube cube, int deepth)
            {
                this.cube = cube;
                this.deepth = deepth;
                list = new List<TNode>();
            }

            public bool IsLeaf
            {
                get { return subNodes == null; }
            }
        }

        private Node<T> root;
        protected double precision;
        private readonly Func<T, BoundingCube, bool> hitTest;
        private readonly Func<Node<T>, T, bool> splitNode;
        private const int maxDeepth = 12;
        private const int maxListCount = 8;

        protected OctTree()
        {
        }

        public OctTree(BoundingCube extent, double precision)
        {
            Initialize(extent, precision);
        }

        /// <summary>
        /// A tree with an own hit test and split rule (null: the object's HitTest and the default rule).
        /// </summary>
        public OctTree(BoundingCube extent, double precision, Func<T, BoundingCube, bool> hitTest, Func<Node<T>, T, bool> splitNode)
            : this(extent, precision)
        {
            this.hitTest = hitTest;
            this.splitNode = splitNode;
        }

        /// <summary>
        /// Starts the tree (empty) with the given extent; the extent is made cubic and a little larger.
        /// </summary>
        protected void Initialize(BoundingCube extent, double precision)
        {
            this.precision = precision;
            GeoPoint center = extent.IsEmpty ? GeoPoint.Origin : extent.GetCenter();
            double half = extent.IsEmpty ? 1.0 : Math.Max(extent.MaxSide / 2.0, precision) * 1.01;
            if (half <= 0.0) half = 1.0;
            root = new Node<T>(new BoundingCube(center, half), 0);
        }

        private bool HitTest(T obj, BoundingCube cube)
        {
            if (hitTest != null) return hitTest(obj, cube);
            return obj.HitTest(ref cube, precision);
        }

        /// <summary>
        /// Decides whether the node is split before objectToAdd is added to it.
        /// </summary>
        protected virtual bool SplitNode(Node<T> node, T objectToAdd)
        {
            if (splitNode != null) return splitNode(node, objectToAdd);
            return node.deepth < maxDeepth && node.list.Count >= maxListCount;
        }

        public void AddObject(T objectToAdd)
        {
            if (root == null) Initialize(objectToAdd.GetExtent(precision), precision);
            BoundingCube ext = objectToAdd.GetExtent(precision);
            for (int i = 0; i < 64 && !ext.IsEmpty && !root.cube.Contains(ext); ++i) Grow(ext);
            Add(root, objectToAdd);
        }

        private void Grow(BoundingCube toContain)
        {
            // the root becomes one of the eight sub nodes of a root twice as large, growing towards toContain
            BoundingCube c = root.cube;
            double size = c.Xmax - c.Xmin;
            double xmin = toContain.Xmin < c.Xmin ? c.Xmin - size : c.Xmin;
            double ymin = toContain.Ymin < c.Ymin ? c.Ymin - size : c.Ymin;
            double zmin = toContain.Zmin < c.Zmin ? c.Zmin - size : c.Zmin;
            Node<T> newRoot = new Node<T>(new BoundingCube(xmin, xmin + 2 * size, ymin, ymin + 2 * size, zmin, zmin + 2 * size), 0);
            List<T> all = GetAllObjects().ToList();
            root = newRoot;
            foreach (T obj in all) Add(root, obj);
        }

        private void Add(Node<T> n, T objectToAdd)
        {
            if (n.IsLeaf)
            {
                if (SplitNode(n, objectToAdd))
                {
                    Split(n);
                }
                else
                {
                    n.list.Add(objectToAdd);
                    return;
                }
            }
            foreach (Node<T> sub in n.subNodes)
            {
                if (HitTest(objectToAdd, sub.cube)) Add(sub, objectToAdd);
            }
        }

        private void Split(Node<T> n)
        {
            BoundingCube c = n.cube;
            double xm = (c.Xmin + c.Xmax) / 2.0, ym = (c.Ymin + c.Ymax) / 2.0, zm = (c.Zmin + c.Zmax) / 2.0;
            n.subNodes = new Node<T>[8];
            int k = 0;
            for (int i = 0; i < 2; ++i)
                for (int j = 0; j < 2; ++j)
                    for (int l = 0; l < 2; ++l)
                    {
                        BoundingCube sc = new BoundingCube(i == 0 ? c.Xmin : xm, i == 0 ? xm : c.Xmax, j == 0 ? c.Ymin : ym, j == 0 ? ym : c.Ymax, l == 0 ? c.Zmin : zm, l == 0 ? zm : c.Zmax);
                        n.subNodes[k++] = new Node<T>(sc, n.deepth + 1);
                    }
            List<T> toDistribute = n.list;
            n.list = new List<T>();
            foreach (T obj in toDistribute)
            {
                foreach (Node<T> sub in n.subNodes)
                {
                    if (HitTest(obj, sub.cube)) sub.list.Add(obj);
                }
            }
        }

        private void Collect(Node<T> n, BoundingCube box, HashSet<T> res)
        {
            if (!n.cube.Interferes(box)) return;
            if (n.IsLeaf)
            {
                foreach (T obj in n.list) res.Add(obj);
            }
            else
            {
                foreach (Node<T> sub in n.subNodes) Collect(sub, box, res);
            }
        }

        /// <summary>
        /// The objects that touch the box.
        /// </summary>
        public T[] GetObjectsFromBox(BoundingCube box)
        {
            if (root == null) return new T[0];
            HashSet<T> candidates = new HashSet<T>();
            Collect(root, box, candidates);
            return candidates.Where(obj => HitTest(obj, box)).ToArray();
        }

        /// <summary>
        /// The objects whose leaves contain the point (within precision).
        /// </summary>
        public T[] GetObjectsFromPoint(GeoPoint point)
        {
            double d = Math.Max(precision, 0.0);
            return GetObjectsFromBox(new BoundingCube(point.x - d, point.x + d, point.y - d, point.y + d, point.z - d, point.z + d));
        }

        /// <summary>
        /// The objects that share a leaf with the given object (candidates for touching it).
        /// </summary>
        public T[] GetObjectsCloseTo(IOctTreeInsertable closeToThis)
        {
            if (root == null) return new T[0];
            HashSet<T> res = new HashSet<T>();
            CollectCloseTo(root, closeToThis, res);
            return res.ToArray();
        }

        private void CollectCloseTo(Node<T> n, IOctTreeInsertable closeToThis, HashSet<T> res)
        {
            BoundingCube cube = n.cube;
            if (!closeToThis.HitTest(ref cube, precision)) return;
            if (n.IsLeaf)
            {
                foreach (T obj in n.list) res.Add(obj);
            }
            else
            {
                foreach (Node<T> sub in n.subNodes) CollectCloseTo(sub, closeToThis, res);
            }
        }

        /// <summary>
        /// All objects of the tree (each once).
        /// </summary>
        private T[] GetAllObjects()
        {
            if (root == null) return new T[0];
            HashSet<T> res = new HashSet<T>();
            CollectAll(root, res);
            return res.ToArray();
        }

        private static void CollectAll(Node<T> n, HashSet<T> res)
        {
            if (n.IsLeaf) foreach (T obj in n.list) res.Add(obj);
            else foreach (Node<T> sub in n.subNodes) CollectAll(sub, res);
        }
    }
}

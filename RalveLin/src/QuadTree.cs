/*
 * Non-generic front for QuadTree<IQuadTreeInsertable>: adding and rectangle queries are forwarded
 * unchanged, so objects of different insertable types share one index.
 */
using System.Collections;

namespace RalveLin
{
    /// <summary>
    /// A QuadTree of any IQuadTreeInsertable objects.
    /// </summary>
    public class QuadTree
    {
        private readonly QuadTree<IQuadTreeInsertable> tree = new QuadTree<IQuadTreeInsertable>();

        public void AddObject(IQuadTreeInsertable objectToAdd)
        {
            tree.AddObject(objectToAdd);
        }

        public ICollection GetObjectsFromRect(BoundingRect rect)
        {
            return tree.GetObjectsFromRect(rect);
        }
    }
}

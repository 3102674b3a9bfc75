// Stands in for System.Collections.Generic.PriorityQueue<TElement,TPriority> (.NET 6+), missing on net48:
// a binary min-heap on the priority; Dequeue returns the element with the lowest priority.
namespace System.Collections.Generic
{
    /// <summary>
    /// Element order among equal priorities is not first-in-first-out: enqueue A, B, C all with
    /// priority 1 and the heap is [A,B,C]; dequeuing A moves C to the root, B is not strictly
    /// smaller, so C comes out before B.
    /// </summary>
    internal class PriorityQueue<TElement, TPriority>
    {
        /// <summary>
        /// Array-backed heap: Key holds the element, Value its priority; the children of index i
        /// sit at 2i+1 and 2i+2, and index 0 holds the lowest priority.
        /// </summary>
        private readonly List<KeyValuePair<TElement, TPriority>> heap = new List<KeyValuePair<TElement, TPriority>>();
        private readonly IComparer<TPriority> comparer;

        public PriorityQueue()
        {
            comparer = Comparer<TPriority>.Default;
        }
        public PriorityQueue(IComparer<TPriority> comparer)
        {
            this.comparer = comparer ?? Comparer<TPriority>.Default;
        }
        public int Count => heap.Count;
        public void Enqueue(TElement element, TPriority priority)
        {
            heap.Add(new KeyValuePair<TElement, TPriority>(element, priority));
            // Sift-up: the new entry rises while strictly smaller than its parent. Example with
            // priorities [2,5,3] plus 1 at index 3: parent 1 (5) swaps, then parent 0 (2) swaps,
            // so 1 becomes the root.
            int i = heap.Count - 1;
            while (i > 0)
            {
                int parent = (i - 1) / 2;
                if (comparer.Compare(heap[i].Value, heap[parent].Value) >= 0) break;
                Swap(i, parent);
                i = parent;
            }
        }
        public TElement Peek()
        {
            if (heap.Count == 0) throw new InvalidOperationException("The queue is empty.");
            return heap[0].Key;
        }
        public bool TryPeek(out TElement element, out TPriority priority)
        {
            if (heap.Count == 0)
            {
                element = default;
                priority = default;
                return false;
            }
            element = heap[0].Key;
            priority = heap[0].Value;
            return true;
        }
        public TElement Dequeue()
        {
            if (!TryDequeue(out TElement element, out TPriority _)) throw new InvalidOperationException("The queue is empty.");
            return element;
        }
        public bool TryDequeue(out TElement element, out TPriority priority)
        {
            if (heap.Count == 0)
            {
                element = default;
                priority = default;
                return false;
            }
            element = heap[0].Key;
            priority = heap[0].Value;
            // The last entry fills the root before removal; with one entry, last is 0, the list
            // empties and the loop below ends at once.
            int last = heap.Count - 1;
            heap[0] = heap[last];
            heap.RemoveAt(last);
            int i = 0;
            while (true)
            {
                // Sift-down: m becomes the strictly smaller child, and the loop stops when neither
                // child is below the current entry.
                int l = 2 * i + 1, r = l + 1, m = i;
                if (l < heap.Count && comparer.Compare(heap[l].Value, heap[m].Value) < 0) m = l;
                if (r < heap.Count && comparer.Compare(heap[r].Value, heap[m].Value) < 0) m = r;
                if (m == i) break;
                Swap(i, m);
                i = m;
            }
            return true;
        }
        public void Clear()
        {
            heap.Clear();
        }
        private void Swap(int a, int b)
        {
            KeyValuePair<TElement, TPriority> t = heap[a];
            heap[a] = heap[b];
            heap[b] = t;
        }
    }
}

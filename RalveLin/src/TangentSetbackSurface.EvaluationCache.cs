using System.Collections.Generic;
using System.Threading;

namespace RalveLin {
    internal sealed partial class TangentSetbackSurface {
        sealed partial class EvaluationCache<TKey, TValue> {
            /// <summary>
            /// The cached value of the key, if its slot holds that key (a colliding key may have replaced it).
            /// </summary>
            internal bool TryGetValue(TKey key, out TValue value) {
                Entry entry = Volatile.Read(ref entries[Index(key)]);
                if (entry != null && EqualityComparer<TKey>.Default.Equals(entry.key, key)) {
                    value = entry.value;
                    return true;
                }
                value = default(TValue);
                return false;
            }
        }
    }
}

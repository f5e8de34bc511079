/*
 * Keeps DataGridViewWordColoringRule objects in a CollectionBase list and offers typed add,
 * lookup, insert, indexer and remove members over it, so callers never cast. Rules keep the order
 * in which they were added or inserted. The list accepts nulls and repeated rules alike.
 */
using System.Collections;

namespace MelbeLia
{
    /// <summary>
    /// Typed list of word rules in evaluation order.
    /// </summary>
    public class DataGridViewWordColoringRuleCollection : CollectionBase
    {
        public DataGridViewWordColoringRuleCollection()
        {
        }

        public DataGridViewWordColoringRuleCollection(DataGridViewWordColoringRule[] items)
        {
            // Adds the array's rules in array order. The array is not kept afterwards, and passing
            // null throws inside the foreach.
            AddRange(items);
        }

        public DataGridViewWordColoringRuleCollection(DataGridViewWordColoringRuleCollection items)
        {
            // Copies the source's entries one at a time, so the two collections change
            // independently afterwards.
            AddRange(items);
        }

        public virtual void AddRange(DataGridViewWordColoringRule[] items)
        {
            foreach (DataGridViewWordColoringRule item in items)
                List.Add(item);
        }

        public virtual void AddRange(DataGridViewWordColoringRuleCollection items)
        {
            foreach (DataGridViewWordColoringRule item in items)
                List.Add(item);
        }

        public virtual void Add(DataGridViewWordColoringRule value)
        {
            List.Add(value);
        }

        public virtual bool Contains(DataGridViewWordColoringRule value)
        {
            return List.Contains(value);
        }

        public virtual int IndexOf(DataGridViewWordColoringRule value)
        {
            return List.IndexOf(value);
        }

        public virtual void Insert(int index, DataGridViewWordColoringRule value)
        {
            List.Insert(index, value);
        }

        public virtual DataGridViewWordColoringRule this[int index]
        {
            // Items added through the typed members always satisfy this cast. An index below 0 or
            // at or above Count throws.
            get { return (DataGridViewWordColoringRule)List[index]; }
            set { List[index] = value; }
        }

        public virtual void Remove(DataGridViewWordColoringRule value)
        {
            // If the same rule occurs more than once, only its first occurrence goes.
            List.Remove(value);
        }
    }
}

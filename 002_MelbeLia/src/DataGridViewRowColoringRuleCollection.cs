/*
 * Keeps DataGridViewRowColoringRule objects in a CollectionBase list and gives typed members to
 * add, search, insert, index and remove them, so callers get rules back without casting. Items
 * stay in the order they were added or inserted. Nothing here rejects nulls or duplicates.
 */
using System.Collections;

namespace MelbeLia
{
    /// <summary>
    /// Typed list of row rules in evaluation order.
    /// </summary>
    public class DataGridViewRowColoringRuleCollection : CollectionBase
    {
        public DataGridViewRowColoringRuleCollection()
        {
        }

        public DataGridViewRowColoringRuleCollection(DataGridViewRowColoringRule[] items)
        {
            // Copies each array element in order. The array itself is not kept, and a null array
            // throws from the foreach.
            AddRange(items);
        }

        public DataGridViewRowColoringRuleCollection(DataGridViewRowColoringRuleCollection items)
        {
            // Copies the other collection's items one by one, so later changes to either list do
            // not affect the other.
            AddRange(items);
        }

        public virtual void AddRange(DataGridViewRowColoringRule[] items)
        {
            foreach (DataGridViewRowColoringRule item in items)
                List.Add(item);
        }

        public virtual void AddRange(DataGridViewRowColoringRuleCollection items)
        {
            foreach (DataGridViewRowColoringRule item in items)
                List.Add(item);
        }

        public virtual void Add(DataGridViewRowColoringRule value)
        {
            List.Add(value);
        }

        public virtual bool Contains(DataGridViewRowColoringRule value)
        {
            return List.Contains(value);
        }

        public virtual int IndexOf(DataGridViewRowColoringRule value)
        {
            return List.IndexOf(value);
        }

        public virtual void Insert(int index, DataGridViewRowColoringRule value)
        {
            List.Insert(index, value);
        }

        public virtual DataGridViewRowColoringRule this[int index]
        {
            // The cast holds for anything stored through the typed members. An index outside
            // 0..Count-1 throws from the underlying list.
            get { return (DataGridViewRowColoringRule)List[index]; }
            set { List[index] = value; }
        }

        public virtual void Remove(DataGridViewRowColoringRule value)
        {
            // Only the first matching entry is removed.
            List.Remove(value);
        }
    }
}

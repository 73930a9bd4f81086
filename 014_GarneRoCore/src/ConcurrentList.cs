/*
 * Provides a list guarded by a single reader-writer lock, with LINQ-like queries, mutations and a
 * diff, each taking the lock for its whole body. Queries such as Where, Select and CopyOf return
 * new lists built under the lock, so callers can keep iterating them after the lock is released.
 * Several methods call others that take the lock again: the remove methods call Filter, Filter and
 * the indexer call AtIndex, and CopyOf calls Where. This works only because the lock allows
 * recursion. IndexableConcurrentList adds a position search, and FilterResult pairs each match
 * with its index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace GarneRo.Core
{
    public class IndexableConcurrentList<T> : ConcurrentList<T> where T : class
    {
        /// <summary>
        /// Returns the zero-based position of the first item that matches, and stops scanning at
        /// that hit. It returns -1 when nothing matches or the list is empty.
        /// </summary>
        public int GetIndexFor(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterReadLock();

                var index = 0;
                foreach (var item in _items)
                {
                    if (predicate(item))
                    {
                        return index;
                    }
                    index++;
                }
                return -1;
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }
    }

    public class ConcurrentList<T> where T : class
    {
        /// <summary>
        /// The backing list is protected and not readonly because SetList swaps in a whole new
        /// instance. Subclasses touch it only while holding _itemsLock, as GetIndexFor does.
        /// </summary>
        protected List<T> _items = new List<T>();
        /// <summary>
        /// Recursion support lets a thread that already holds this lock enter it again, for example
        /// as a reader while it holds the write lock. ForEachWithIndex relies on this through
        /// AtIndex, and the remove methods rely on it through Filter. Without recursion those calls
        /// would throw LockRecursionException.
        /// </summary>
        protected readonly ReaderWriterLockSlim _itemsLock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

        /// <summary>
        /// Collects each matching item together with its index at the time of the call. Once the
        /// lock is released and the list changes, those indices may no longer point at the same
        /// items.
        /// </summary>
        public IEnumerable<FilterResult> Filter(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterReadLock();

                var results = new List<FilterResult>();
                for (var index = 0; index <= _items.Count - 1; index++)
                {
                    var item = AtIndex(index);
                    if (predicate(item))
                    {
                        results.Add(new FilterResult { Item = item, Index = index });
                    }
                }

                return results;
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }
        
            
        public List<T> Where(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Where(predicate).ToList();
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// The predicate receives each item's index as well as the item.
        /// </summary>
        public List<T> Where(Func<T, int, bool> predicate)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Where(predicate).ToList();
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// Returns null, the default for a class T, when no item matches.
        /// </summary>
        public T FirstOrDefault(Func<T, bool> func)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.FirstOrDefault(func);
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// The given list is stored as it is, not copied, so the caller and this object share the
        /// same instance from then on.
        /// </summary>
        public void SetList(List<T> newItemsList)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                _items = newItemsList;
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }  
        }

        /// <summary>
        /// A negative index or one at or beyond Count returns null instead of throwing. Returning
        /// null here relies on T being a class.
        /// </summary>
        public T AtIndex(int index)
        {
            try
            {
                _itemsLock.EnterReadLock();

                if (index <= -1 || index > _items.Count - 1)
                {
                    return null;
                }
                return _items[index];
            }
            finally
            {
                _itemsLock.ExitReadLock();
            } 
        }

        /// <summary>
        /// Returns the backing list itself without taking the lock. Changes made through the
        /// returned list skip the lock that every other method uses.
        /// </summary>
        public List<T> GetWritableItemsList()
        {
            return _items;
        }

        public void Clear()
        {
            try
            {
                _itemsLock.EnterWriteLock();
                _items.Clear();
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            } 
        }

        public bool Empty()
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Count == 0;
            }
            finally
            {
                _itemsLock.ExitReadLock();
            } 
        }

        /// <summary>
        /// Passes each item and its index to the action while the write lock blocks all other
        /// threads. The action can still read through this object, because the lock can be
        /// re-entered.
        /// </summary>
        public void ForEachWithIndex(Action<T, int> thing)
        {
            try
            {
                _itemsLock.EnterWriteLock();

                for (var i = 0; i <= _items.Count - 1; i++)
                {
                    thing(AtIndex(i), i);
                }
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            } 
        }

        /// <summary>
        /// Unlike ForEachWithIndex, this loop uses foreach. An action that adds or removes items
        /// therefore makes the List enumerator throw InvalidOperationException.
        /// </summary>
        public void ForEach(Action<T> thing)
        {
            try
            {
                _itemsLock.EnterWriteLock();

                foreach (var item in _items)
                {
                    thing(item);
                }
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        public bool Any(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Any(predicate);
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// ToList runs before the lock is released, so the selector executes now rather than during
        /// some later enumeration.
        /// </summary>
        public IEnumerable<TR> Select<TR>(Func<T, TR> selector)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Select(selector).ToList();
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        public IEnumerable<TR> Select<TR>(Func<T, int, TR> selector)
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Select(selector).ToList();
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        public void AddItem(T item)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                _items.Add(item);
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// The getter returns null for an out-of-range index by way of AtIndex. The setter writes
        /// through the List indexer instead, which throws ArgumentOutOfRangeException.
        /// </summary>
        public T this[int i]
        {
            get
            {
                try
                {
                    _itemsLock.EnterReadLock();
                    return AtIndex(i);
                }
                finally
                {
                    _itemsLock.ExitReadLock();
                }
            }
            set
            {
                try
                {
                    _itemsLock.EnterWriteLock();
                    _items[i] = value;
                }
                finally
                {
                    _itemsLock.ExitWriteLock();
                }
            }
        }

        public void AddRange(IEnumerable<T> items)
        {
            try
            {
                _itemsLock.EnterWriteLock();

                _items.AddRange(items);
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Removes only the first match in list order and reports whether one was found. Holding
        /// the write lock across both Filter and RemoveAt keeps the found index valid.
        /// </summary>
        public bool RemoveFirstFound(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                var foundItems = Filter(predicate).ToList();
                if (foundItems.Count != 0)
                {
                    _items.RemoveAt(foundItems.First().Index);
                    return true;
                }

                return false;
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Works like RemoveFirstFound but returns the removed item, or null when nothing matched.
        /// </summary>
        public T RemoveFirstItemFound(Func<T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                var foundItems = Filter(predicate).ToList();
                if (foundItems.Count != 0)
                {
                    var found = foundItems.First();
                    _items.RemoveAt(found.Index);
                    return found.Item;
                }

                return null;
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Walks from the end and removes item i when the predicate pairs it with any other item,
        /// so the earliest item of each duplicate group stays. Removing at i shifts only later
        /// positions, so i-1 is still valid on the next pass. Example with [A, B, A2] where A
        /// matches A2: at i=2, A2 matches A and is removed; B matches nothing; at i=0, A2 is gone,
        /// so A stays, leaving [A, B].
        /// </summary>
        public void RemoveDuplicates(Func<T, T, bool> predicate)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                for (var i = _items.Count - 1; i >= 0; i += -1)
                {
                    var item = _items[i];
                    for (var index = _items.Count - 1; index >= 0; index += -1)
                    {
                        if (i != index && predicate(item, AtIndex(index)))
                        {
                            _items.RemoveAt(i);
                            break;
                        }
                    }
                }
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Sorts in place. List.Sort is not stable, so items the comparison treats as equal may
        /// change order.
        /// </summary>
        public void Sort(Comparison<T> comparer)
        {
            try
            {
                _itemsLock.EnterWriteLock();
                _items.Sort(comparer);
            }
            finally
            {
                _itemsLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Returns a new list holding the same item references; the items themselves are not
        /// cloned.
        /// </summary>
        public List<T> CopyOf()
        {
            try
            {
                _itemsLock.EnterReadLock();
                return Where(i => true).ToList();
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        public int Size()
        {
            try
            {
                _itemsLock.EnterReadLock();
                return _items.Count;
            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// Added holds the items of newItems that the current list lacks, and Removed holds the
        /// reverse, both judged by the given comparer. Except also drops repeated items. Example:
        /// current [a, b, c] and new [b, c, d] give Added [d] and Removed [a].
        /// </summary>
        public ListDifference<T> GetDifference(List<T> newItems, IEqualityComparer<T> comparer)
        {
            try
            {
                _itemsLock.EnterReadLock();
                var added = newItems.Except(_items, comparer);
                var removed = _items.Except(newItems, comparer);

                return new ListDifference<T>
                {
                    Added = added.ToList(),
                    Removed = removed.ToList()
                };

            }
            finally
            {
                _itemsLock.ExitReadLock();
            }
        }

        /// <summary>
        /// Pairs an item found by Filter with the position it had at that moment.
        /// </summary>
        public class FilterResult
        {
            public T Item { get; set; }
            public int Index { get; set; }
        }
    }

    /// <summary>
    /// Result of GetDifference; both sequences are built as lists before the read lock is released.
    /// </summary>
    public class ListDifference<T>
    {
        public IEnumerable<T> Added;
        public IEnumerable<T> Removed;
    }
}

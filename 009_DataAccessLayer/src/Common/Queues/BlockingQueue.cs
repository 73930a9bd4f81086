/*
 * Wraps a Queue<T> so that adding, counting and removing items each happen under a lock on the
 * inner queue, letting several threads share one first-in, first-out queue.
 */
using System.Collections.Generic;

namespace DataAccessLayer.Common.Queues
{
    public class BlockingQueue<T>
    {
        private Queue<T> Queue { get; set; }
        public BlockingQueue()
        {
            this.Queue = new Queue<T>();
        }

        public void Add(T obj)
        {
            lock (this.Queue)
            {
                this.Queue.Enqueue(obj);
            }
        }

        public bool HasItems()
        {
            lock (this.Queue)
            {
                return this.Queue.Count != 0;
            }
        }

        public int Count()
        {
            lock (this.Queue)
            {
                return this.Queue.Count;
            }
        }

        /// <summary>
        /// Removes the oldest item; Queue.Dequeue throws InvalidOperationException when the queue
        /// is empty.
        /// </summary>
        public T Take()
        {
            lock (this.Queue)
            {
                return this.Queue.Dequeue();
            }
        }
    }
}

using System;
using System.Threading.Tasks;

namespace Client.CADAccess
{
    public interface IDelayedTaskExecutor
    {
        void RunTaskAfterDelay(Task task, TimeSpan delay);
        void ClearTasks();
    }

    public class DelayedTaskExecutor : IDelayedTaskExecutor
    {
        private readonly object _currentTaskLock = new object();
        private Task _currentTask;
        private int _generation;

        public void RunTaskAfterDelay(Task task, TimeSpan delay)
        {
            int generation;
            lock (_currentTaskLock)
            {
                _currentTask = task;
                generation = ++_generation;
            }

            Task.Delay(delay).ContinueWith(t =>
            {
                lock (_currentTaskLock)
                {
                    if (generation == _generation)
                    {
                        _currentTask.RunSynchronously();
                    }
                }
            });
        }

        public void ClearTasks()
        {
            lock (_currentTaskLock)
            {
                _currentTask = new Task(() => { });
                _generation++;
            }
        }
    }
}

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

        public void RunTaskAfterDelay(Task task, TimeSpan delay)
        {
            lock (_currentTaskLock)
            {
                _currentTask = task;
            }

            Task.Delay(delay).ContinueWith(t =>
            {
                lock (_currentTaskLock)
                {
                    _currentTask.RunSynchronously();
                }
            });
        }

        public void ClearTasks()
        {
            lock (_currentTaskLock)
            {
                _currentTask = new Task(() => { });
            }
        }
    }
}

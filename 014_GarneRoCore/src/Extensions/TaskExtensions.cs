/*
 * Passes a task's result to an action only when the task completes before the timeout; later
 * results are ignored.
 */
using System;
using System.Threading.Tasks;

namespace GarneRo.Core.Extensions
{
    public static class TaskExtensions
    {
        public static async Task HandleWithin<T>(this Task<T> task, TimeSpan timeout, Action<T> action)
        {
            if (await Task.WhenAny(task, Task.Delay(timeout)) == task)
            {
                action(task.Result);
            }
        }
    }
}

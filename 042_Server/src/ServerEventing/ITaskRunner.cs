/*
 * Runs an asynchronous piece of work given as a function returning a Task.
 */
using System;
using System.Threading.Tasks;

namespace Server.ServerEventing
{
    public interface ITaskRunner
    {
        void Run(Func<Task> t);
    }
}

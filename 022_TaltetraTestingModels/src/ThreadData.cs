/*
 * One thread's identifier and its accumulated processor time.
 */
using System;

namespace Taltetra.Testing.Models
{
    public class ThreadData
    {
        public int ThreadID { get; set; }
        public Double TotalProcessorTime { get; set; }
    }
}

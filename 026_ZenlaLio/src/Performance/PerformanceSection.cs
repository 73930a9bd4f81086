/*
 * Times a block of code with a Stopwatch: the constructor starts timing unless autoStart is false,
 * and disposing stops it, so a using statement measures exactly its body.
 */
using System;
using System.Diagnostics;

namespace ZenlaLio.Performance
{
    /// <summary>
    /// Measures execution time. 
    /// Example:
    /// using (new PerformanceSection()) {  }
    /// </summary>
    public class PerformanceSection : IDisposable
    {
        private Stopwatch stopwatch;

        /// <summary>
        /// Starts performance measurement.
        /// </summary>
        /// <param name="autoStart">starts the measurement immediately</param>
        public PerformanceSection(bool autoStart = true)
        {
            stopwatch = new Stopwatch();

            if (autoStart)
            {
                Start();
            }
        }

        public void Dispose()
        {
            // Stop keeps the accumulated time, so ElapsedTime and ElapsedMilliseconds still report
            // it after the using block ends.
            this.Stop();
        }

        public void Start()
        {
            // A second Start after Stop resumes counting from the earlier total rather than from
            // zero.
            stopwatch.Start();
        }

        public void Stop()
        {
            this.stopwatch.Stop();
           
        }

        public TimeSpan ElapsedTime()
        {
            return this.stopwatch.Elapsed;
        }

        public long ElapsedMilliseconds()
        {
            return this.stopwatch.ElapsedMilliseconds;

        }
    }
}

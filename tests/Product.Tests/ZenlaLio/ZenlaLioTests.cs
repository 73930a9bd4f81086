using System.Threading;
using Xunit;
using ZenlaLio.Performance;

namespace Product.Tests.ZenlaLio
{
    public class ZenlaLioTests
    {
        [Fact]
        public void PerformanceSection_MeasuresElapsedTime()
        {
            var section = new PerformanceSection();
            using (section) { Thread.Sleep(30); }
            long elapsed = section.ElapsedMilliseconds();
            Thread.Sleep(20);
            Assert.True(elapsed >= 25);
            Assert.Equal(elapsed, section.ElapsedMilliseconds());
        }
    }
}

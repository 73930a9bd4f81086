using System.Threading;
using Xunit;
using ZenlaLio.Performance;

namespace Product.Tests
{
    public class ZenlaLioTests
    {
        [Fact]
        public void PerformanceSection_MeasuresElapsedTime()
        {
            var section = new PerformanceSection();
            using (section) { Thread.Sleep(30); }
            Assert.True(section.ElapsedMilliseconds() >= 25);
        }
    }
}

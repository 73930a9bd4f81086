/*
 * Adapts a log4net logger to a TextWriter: each string passed to WriteLine becomes one Info entry.
 * The writer formats with the invariant culture and reports UTF-8 as its encoding.
 */
using System.Globalization;
using System.IO;
using System.Text;
using log4net;

namespace GarneRo.Core
{
    public class Log4NetTraceWriter : TextWriter
    {
        private readonly ILog _logger;

        public Log4NetTraceWriter(ILog logger) : base(CultureInfo.InvariantCulture)
        {
            _logger = logger;
        }

        public override void WriteLine(string value)
        {
            _logger.Info(value);
        }

        public override Encoding Encoding => Encoding.UTF8;
    }
}

/*
 * Bridges Microsoft.Extensions.Logging to log4net. The provider hands out one cached adapter per
 * category, each wrapping the log4net logger of that name. The adapter maps each LogLevel to a
 * log4net level and writes only when log4net has that level enabled. Scopes are accepted but carry
 * nothing.
 */
using System;
using System.Collections.Concurrent;
using log4net.Core;
using Microsoft.Extensions.Logging;
using ILog = log4net.ILog;
using ILogger = Microsoft.Extensions.Logging.ILogger;

namespace ConnectionServiceClient
{
    internal class Log4NetLogger : ILogger
    {
        private readonly ILog _log;

        public Log4NetLogger(ILog log)
        {
            _log = log;
        }

        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception,
            Func<TState, Exception, string> formatter)
        {
            // Checked first so the formatter, which may build a costly string, only runs for
            // enabled levels.
            if (!IsEnabled(logLevel))
            {
                return;
            }

            var message = formatter(state, exception);
            // Passing this adapter's type lets log4net skip its frames when it works out the
            // caller's location.
            _log.Logger.Log(typeof(Log4NetLogger), Convert(logLevel), message, exception);
        }

        public bool IsEnabled(LogLevel logLevel)
        {
            return _log.Logger.IsEnabledFor(Convert(logLevel));
        }

        /// <summary>
        /// LogLevel.None maps to Off; any value outside the enum throws
        /// ArgumentOutOfRangeException, from IsEnabled as well as from Log.
        /// </summary>
        private Level Convert(LogLevel logLevel)
        {
            switch (logLevel)
            {
                case LogLevel.Trace:
                    return Level.Trace;
                case LogLevel.Debug:
                    return Level.Debug;
                case LogLevel.Information:
                    return Level.Info;
                case LogLevel.Warning:
                    return Level.Warn;
                case LogLevel.Error:
                    return Level.Error;
                case LogLevel.Critical:
                    return Level.Critical;
                case LogLevel.None:
                    return Level.Off;
                default:
                    throw new ArgumentOutOfRangeException(nameof(logLevel), logLevel, null);
            }
        }

        /// <summary>
        /// Scopes are ignored; the returned object does nothing when disposed.
        /// </summary>
        public IDisposable BeginScope<TState>(TState state)
        {
            return new VoidScope();
        }

        private class VoidScope : IDisposable
        {
            public void Dispose()
            {
            }
        }
    }

    internal class Log4NetProvider : ILoggerProvider
    {
        private readonly ConcurrentDictionary<string, ILogger> _loggers = new ConcurrentDictionary<string, ILogger>();

        /// <summary>
        /// Only empties the cache; the log4net loggers themselves are left as they are.
        /// </summary>
        public void Dispose()
        {
            _loggers.Clear();
        }

        /// <summary>
        /// Repeated calls for one category return the cached adapter instead of wrapping the
        /// log4net logger again.
        /// </summary>
        public ILogger CreateLogger(string categoryName)
        {
            if (!_loggers.TryGetValue(categoryName, out var logger))
            {
                logger = CreateLoggerImpl(categoryName);
                _loggers.TryAdd(categoryName, logger);
            }

            return logger;
        }

        private ILogger CreateLoggerImpl(string category)
        {
            return new Log4NetLogger(log4net.LogManager.GetLogger(category));
        }
    }
}

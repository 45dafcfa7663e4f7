/*
 * Adapts the logging interface to the console by writing each message as "Level : message".
 * IsEnabled always returns true, so no level is filtered out. BeginScope returns null, so scopes
 * are not tracked, and entries without a formatter are dropped.
 */
using System;

using ILoggerExt = Microsoft.Extensions.Logging.ILogger;

namespace DotNetKit.Env
{
    internal class LoggerPublisher : ILoggerExt
    {
        public IDisposable BeginScope<TState>(TState state)
        {
            return null;
        }

        public bool IsEnabled(Microsoft.Extensions.Logging.LogLevel logLevel)
        {
            return true;
        }

        public void Log<TState>(Microsoft.Extensions.Logging.LogLevel logLevel, Microsoft.Extensions.Logging.EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
        {
            if (formatter == null)
                return;

            SendMessage(logLevel.ToString(), formatter(state, exception));
        }

        public void SendMessage(string v1, string v2)
        {
            Console.WriteLine($"{v1} : {v2}");
        }
    }
}

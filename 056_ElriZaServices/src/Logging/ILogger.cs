using System;

namespace ElriZa.Services.Logging
{
    /// <summary>
    /// Members are declared from least to most severe.
    /// </summary>
    public enum LogLevel
    {
        Verbose,
        Debug,
        Info,
        Warning,
        Error,
        Fatal
    }
    public interface ILogger
    {
        /// <summary>
        /// Enrich the log events. Attaches properties to the log events.
        /// </summary>
        /// <param name="propertyName">Name of the property to be attached.</param>
        /// <param name="value">Value of the property to be attached.</param>
        /// <param name="destructureObjects">Destructure the value.</param>
        /// <returns><see cref="ILogger"/></returns>
        ILogger ForContext(string propertyName, object value, bool destructureObjects = false);
        void Verbose(string messageTemplate);
        /// <summary>
        /// messageTemplate is optional, so an exception can be logged alone.
        /// </summary>
        void Verbose(Exception exception, string messageTemplate = null);
        void Debug(string messageTemplats);
        void Debug(Exception exception, string messageTemplate = null);
        void Info(string messageTemplates);
        void Info(Exception exception, string messageTemplate = null);
        void Warning(string messageTemplates);
        void Warning(Exception exception, string messageTemplate = null);
        void Error(string messageTemplates);
        void Error(Exception exception, string messageTemplate = null);
        void Fatal(string messageTemplates);
        void Fatal(Exception exception, string messageTemplate = null);
    }
}

using System;

namespace ElriZa.Services.Logging
{
    /// <summary>
    /// ILogger over a Serilog logger; each ForContext gives a new wrapper with the property added.
    /// </summary>
    public class Logger : ILogger
    {
        private readonly Serilog.ILogger _logger;

        public Logger(Serilog.ILogger logger)
        {
            _logger = logger;
        }

        public ILogger ForContext(string propertyName, object value, bool destructureObjects = false)
        {
            return new Logger(_logger.ForContext(propertyName, value, destructureObjects));
        }

        public void Verbose(string messageTemplate) => _logger.Verbose(messageTemplate);
        public void Verbose(Exception exception, string messageTemplate = null) => _logger.Verbose(exception, messageTemplate ?? exception?.Message);
        public void Debug(string messageTemplate) => _logger.Debug(messageTemplate);
        public void Debug(Exception exception, string messageTemplate = null) => _logger.Debug(exception, messageTemplate ?? exception?.Message);
        public void Info(string messageTemplate) => _logger.Information(messageTemplate);
        public void Info(Exception exception, string messageTemplate = null) => _logger.Information(exception, messageTemplate ?? exception?.Message);
        public void Warning(string messageTemplate) => _logger.Warning(messageTemplate);
        public void Warning(Exception exception, string messageTemplate = null) => _logger.Warning(exception, messageTemplate ?? exception?.Message);
        public void Error(string messageTemplate) => _logger.Error(messageTemplate);
        public void Error(Exception exception, string messageTemplate = null) => _logger.Error(exception, messageTemplate ?? exception?.Message);
        public void Fatal(string messageTemplate) => _logger.Fatal(messageTemplate);
        public void Fatal(Exception exception, string messageTemplate = null) => _logger.Fatal(exception, messageTemplate ?? exception?.Message);
    }

    /// <summary>
    /// One line of the compact JSON log: @t, @l, @m and the event's other properties.
    /// </summary>
    public class AutomationLogEvent
    {
        public string Message { get; set; }
        public DateTime TimeStamp { get; set; }
        public string Level { get; set; }
        public System.Collections.Generic.Dictionary<string, object> Properties { get; set; } = new System.Collections.Generic.Dictionary<string, object>();
    }
}

/*
 * Sets up one process-wide Serilog logger that always writes to the debug output and, when given a
 * path, also writes Information-and-above events as one compact JSON object per line to a shared
 * file. ConditionalFormatter renders the debug text and appends a property dump only when an event
 * carries properties beyond the enriched standard ones. CorrelationIdUtil runs a call inside a log
 * context scope holding a fresh GUID, which only reaches events because the logger enriches from
 * LogContext. LeapLoggerUtil reads such a JSON-lines file back into AutomationLogEvent objects.
 */
using Microsoft.Office.Core;

using Newtonsoft.Json.Linq;

using Serilog;
using Serilog.Context;
using Serilog.Events;
using Serilog.Exceptions;
using Serilog.Formatting;
using Serilog.Formatting.Compact;
using Serilog.Formatting.Display;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Services.Logging
{
    /// <summary>
    /// Chooses between two message templates for each event, so ordinary events stay on one line
    /// and only unusual ones get their extra properties printed.
    /// </summary>
    public class ConditionalFormatter : ITextFormatter
    {
        private readonly MessageTemplateTextFormatter WithoutProperties = new MessageTemplateTextFormatter(BaseTemplate);
        /// <summary>
        /// Same template with the full property set appended after the first NewLine, giving a
        /// second output line for the extras.
        /// </summary>
        private readonly MessageTemplateTextFormatter WithProperties = new MessageTemplateTextFormatter(BaseTemplate + "{Properties}{NewLine}");
        /// <summary>
        /// Keys produced by enrichment or by LoggerFactory; Timestamp, Level and Message are not
        /// properties and so never count here.
        /// </summary>
        private readonly List<string> StandardProperties = new List<string> { "Application", "CorrelationId", "SourceContext", "ThreadId", "ThreadName" };
        private const string BaseTemplate = "[{Application}] [{Timestamp:yyyy-MM-dd HH:mm:ss.ffff zzz} {Level:u3}] {CorrelationId} | {SourceContext} <{ThreadId}, {ThreadName}> | {Message:lj}{Exception}{NewLine}";
        public void Format(Serilog.Events.LogEvent logEvent, TextWriter output)
        {
            // An event with only Application, SourceContext and ThreadId uses the short form; one
            // that also carries Method from AddMethodName makes Any true and gets the Properties
            // line.
            if (logEvent.Properties.Any(p => !StandardProperties.Contains(p.Key)))
                WithProperties.Format(logEvent, output);
            else
                WithoutProperties.Format(logEvent, output);
        }
    }

    public static class CorrelationIdUtil
    {
        /// <summary>
        /// Matches the Office ribbon onAction callback shape, so ribbon handlers can be wrapped
        /// like plain actions.
        /// </summary>
        public delegate void RibbonControlOnAction(IRibbonControl oControl);
        public static void CorrelatedAction(Action action)
        {
            // The using removes the pushed property when the action returns or throws, and a
            // nested call's new id hides this one until its own scope ends.
            using (LogContext.PushProperty("CorrelationId", Guid.NewGuid()))
            {
                action();
            }
        }

        public static void CorrelatedRibbonOnAction(IRibbonControl oControl, RibbonControlOnAction eventHandler)
        {
            using (LogContext.PushProperty("CorrelationId", Guid.NewGuid()))
            {
                eventHandler(oControl);
            }
        }
        public static void CorrelatedEventHandler(object sender, EventArgs e, EventHandler eventHandler)
        {
            using (LogContext.PushProperty("CorrelationId", Guid.NewGuid()))
            {
                eventHandler(sender, e);
            }
        }
    }


    public static class LeapLoggerUtil
    {
        /// <summary>
        /// Expects the one-object-per-line output of the compact JSON formatter; an empty file
        /// yields an empty list, and a missing file throws from OpenRead.
        /// </summary>
        public static List<AutomationLogEvent> GetLogEvent(string logPath)
        {
            List<AutomationLogEvent> logEvents = new List<AutomationLogEvent>();
            using (FileStream fs = File.OpenRead(logPath))
            using (StreamReader reader = new StreamReader(fs))

            {
                // read the whole file into a string
                string inputString = reader.ReadToEnd();

                // create the JSON list from the string
                if (!string.IsNullOrEmpty(inputString))
                {
                    //Needs this to split the JSON object properly
                    string[] strings = inputString.TrimEnd().Split('\n');
                    //Needs to add this to make a proper JSON array
                    JArray array = JArray.Parse("[" + String.Join(",", strings) + "]");

                    //Populate class of AutomationLogEvent with the JSON array
                    if (array != null)
                    {
                        // Each element is one log event object, and each item inside it is a
                        // JProperty whose Name and underlying JValue are read dynamically.
                        foreach (var json in array)
                        {
                            AutomationLogEvent obj = new AutomationLogEvent();
                            foreach (var item in json)
                            {
                                string key = ((dynamic)item).Name;
                                dynamic value = ((dynamic)item).Value.Value;
                                // Only the reserved keys for message, timestamp and level get
                                // their own fields; everything else, including @i and @x, lands in
                                // Properties.
                                switch (key)
                                {
                                    case "@m":
                                        obj.Message = value;
                                        break;
                                    case "@t":
                                        obj.TimeStamp = value;
                                        break;
                                    case "@l":
                                        // The compact formatter omits @l for Information events,
                                        // so those leave Level at its default.
                                        obj.Level = value;
                                        break;
                                    default:
                                        obj.Properties.Add(key, value);
                                        break;
                                }
                            }
                            logEvents.Add(obj);
                        }
                    }
                }
            }
            return logEvents;
        }
    }

    public class Configuration
    {
        /// <summary>
        /// Serilog's default Log.Logger before any configuration is a SilentLogger, so this tells
        /// whether any setup has run.
        /// </summary>
        public static bool LoggerIsConfigured => Log.Logger.GetType().Name != "SilentLogger";
        static Configuration()
        {
            CorrelationId = Guid.NewGuid().ToString();
        }

        private static string CorrelationId
        {
            get;
            set;
        }

        /// <summary>
        /// With a logger already in place and an empty path, nothing is rebuilt and the existing
        /// logger is returned.
        /// </summary>
        public static Serilog.ILogger ConfigureLogger(string logFilePath = "")
        {
            if (!LoggerIsConfigured || !string.IsNullOrWhiteSpace(logFilePath))
            {
                var loggerConfiguration = new LoggerConfiguration()
                    .MinimumLevel.Verbose()
                    .WriteTo.Debug(new ConditionalFormatter())
                    .Enrich.WithThreadId()
                    .Enrich.WithThreadName()
                    .Enrich.WithExceptionDetails()
                    .Enrich.WithProperty("Application", "LOA")
                    .Enrich.FromLogContext();
                if (!string.IsNullOrWhiteSpace(logFilePath))
                {
                    // ChangeExtension turns a path such as logs/app.txt into logs/app.json; shared
                    // lets several processes append to the same file.
                    loggerConfiguration.WriteTo
                        .File(new RenderedCompactJsonFormatter(), Path.ChangeExtension(logFilePath, "json"), restrictedToMinimumLevel: LogEventLevel.Information, shared: true, retainedFileCountLimit: 31);
                }
                Log.Logger = loggerConfiguration.CreateLogger();
            }
            return Log.Logger;
        }
    }

    /// <summary>
    /// Each method returns a new contextual logger carrying one named property and leaves the
    /// logger it was called on unchanged.
    /// </summary>
    public static class LoggerExtensions
    {
        public static ILogger AddApplicationName(this ILogger logger, string applicationName)
        {
            return logger.ForContext("Application", applicationName);
        }
        public static ILogger AddSourceContext(this ILogger logger, string sourceContext)
        {
            return logger.ForContext("SourceContext", sourceContext);
        }

        public static ILogger AddMethodName(this ILogger logger, string methodName)
        {
            return logger.ForContext("Method", methodName);
        }

        public static ILogger AddResult(this ILogger logger, string result)
        {
            return logger.ForContext("Result", result);
        }

        public static ILogger AddElapsedTime(this ILogger logger, TimeSpan elapsedTime)
        {
            return logger.ForContext("ElapsedTime", elapsedTime);
        }
        public static ILogger AddElapsedMilliseconds(this ILogger logger, long elapsedMilliseconds)
        {
            return logger.ForContext("ElapsedMilliseconds", elapsedMilliseconds);
        }
        public static ILogger AddErrorNumber(this ILogger logger, int errorNumber)
        {
            return logger.ForContext("ErrorNumber", errorNumber);
        }

        public static ILogger AddXML(this ILogger logger, string xml)
        {
            return logger.ForContext("XML", xml);
        }

        /// <summary>
        /// Uses the same XML property name as the string overload, so either form appears under one
        /// key.
        /// </summary>
        public static ILogger AddXML(this ILogger logger, XElement xml)
        {
            return logger.ForContext("XML", xml);
        }
    }
}

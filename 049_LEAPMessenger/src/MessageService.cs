/*
 * Handles command-line arguments that carry LEAP links. Each one starting with "--url=leap:", in
 * any letter case, has that prefix cut off and is rebuilt by MessageFactory into a message, and
 * its XML is written to the file at PublicInformation.AutomationOutputFileNamePath. LEAP is then
 * started if not running, or otherwise brought to the front. Other arguments are only logged.
 */
using System;
using System.Xml.Linq;
using System.IO;
using ElriZa.Services.Logging;
using BrilaTro.Tools.XML;
using BrilaTro.Public;
using BrilaTro.Public.Application;
using BrilaTro.Tools;

namespace LEAPMessenger
{
    public class MessageService
    {
        private readonly ILogger _logger;

        public MessageService()
        {
            _logger = LoggerFactory.Create("MessageService");
        }

        public void ProcessArguments(string[] arguments)
        {
            try
            {
                // One try wraps the whole loop, so the first failing argument stops all later ones
                // and is only logged.
                foreach (string arg in arguments)
                {
                    _logger.Debug("Processing argument: " + arg);
                    string leapPrefix = "--url=leap:";
                    if (arg != null && arg.StartsWith(leapPrefix, StringComparison.OrdinalIgnoreCase))
                    {
                        BaseMessage message = MessageFactory.CreateMessage(arg.Substring(leapPrefix.Length));                        
                        SendToLeap(message);

                        if (!ApplicationUtilities.ApplicationRunning())
                        {
                            ApplicationUtilities.LaunchLEAPApplication();
                        } 
                        else
                        {
                            _logger.Debug("BringToFront Start");
                            // Wait blocks this thread until the bring-to-front task ends.
                            Toolbox.BringToFrontAsync().Wait();
                            _logger.Debug("BringToFront End");
                        }
                    }
                }
            }
            catch (Exception ex) 
            {
                _logger.Error(ex, null);
            }
        }

        private void SendToLeap(BaseMessage message)
        {
            XElement xmlMessage = message.ToXml();
            XML.SaveXML(PublicInformation.AutomationOutputFileNamePath, ref xmlMessage);
            _logger.Debug(string.Format("Message sent to LEAP: {0}", xmlMessage));
        }
    }
}

/*
 * Keeps, for each tune-up action, a record of the instance IDs it has been done for, stored in
 * tuneup.xml under the current context's admin folder. The constructor reads the file once, or
 * starts from an empty TuneUp root when the file does not exist. IsTuneUpDoneForInstance queries
 * that in-memory copy. TuneUpDoneForInstance adds an entry and saves the whole document
 * immediately, so changes made to the file by others after construction are not seen here.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Xml;
using System;
using System.IO;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Helper
{
    public class TuneUpTracking
    {
        private readonly XElement _tuneUpXml;
        private readonly string _tuneUpXmlFile;

        public static string GetTuneUpTrackingFileName()
        {
            var path = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "tuneup.xml");
            LogManager.GetLogger("TuneUpTracking").Info("tuneup file path: " + path);
            return path;
        }

        public TuneUpTracking(string tuneUpXmlFile)
        {
            _tuneUpXmlFile = tuneUpXmlFile;
            _tuneUpXml = File.Exists(_tuneUpXmlFile)
                ? XmlFile.ExclusiveRead(_tuneUpXmlFile)
                : new XElement("TuneUp");
        }

        public bool IsTuneUpDoneForInstance(TuneUpAction action, Guid instanceId)
        {
            // Matches on the action's string form in the Name attribute and on the ID's text in an
            // InstanceId child.
            return _tuneUpXml.Find($"Action[@Name='{action}']/InstanceId[.='{instanceId}']") != null;
        }

        public void TuneUpDoneForInstance(TuneUpAction action, Guid instanceId)
        {
            // An ID that is already recorded for the action returns without saving, so repeated
            // calls add no duplicates.
            if (_tuneUpXml.Find($"Action[@Name='{action}']/InstanceId[.='{instanceId}']") != null) return;
            var actionElem = _tuneUpXml.Find($"Action[@Name='{action}']");
            if (actionElem == null)
            {
                // The first ID recorded for an action creates its Action element.
                actionElem = new XElement("Action", new XAttribute("Name", action));
                _tuneUpXml.Add(actionElem);
            }
            actionElem.Add(new XElement("InstanceId", instanceId));
            _tuneUpXml.ExclusiveSave(_tuneUpXmlFile);
        }
    }
}

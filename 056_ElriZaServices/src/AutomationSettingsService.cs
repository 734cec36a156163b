/*
 * Reads and writes add-in settings held in one XML tree loaded from the path service's automation
 * settings path. Each Get method loads the tree on first use, takes one named child section and
 * maps its elements to a settings model through ElementValueToBoolean or ElementValueToInt, which
 * fall back to defaults when the section, element or value is absent. Each Update method replaces
 * its section in memory with a freshly formatted block. Only SaveAutomationSettings writes the
 * tree back to the same path, so callers run a Get, then Updates, then Save. Get and Update
 * failures are logged and swallowed.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Extensions;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using System;
using System.Linq;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class AutomationSettingsService : IAutomationSettingsService
    {
        /// <summary>
        /// Root of the settings file, cached by the first Get call and shared by every reader and
        /// writer. It stays null until a Get method runs and is not reloaded afterwards, so later
        /// edits to the file on disk are not seen.
        /// </summary>
        private XElement _automationSettingsXML;
        /// <summary>
        /// Names of the root's child sections; each Get and its matching Update must use the same
        /// constant so that a written section is found again on read.
        /// </summary>
        private const string OUTLOOK_XML_NAME = "Outlook";
        private const string GENERAL_XML_NAME = "General";
        private const string INSERT_FIELD_XML_NAME = "InsertField";
        private const string WORD_XML_NAME = "Word";
        private const string EXCEL_XML_NAME = "Excel";
        private const string SUGGESTED_SEARCH_XML_NAME = "SuggestedSearch";
        private const string CONDITONAL_FIELDS_XML_NAME = "ConditionalFields";
        
        private readonly ILeapPathService _leapPathService;
        private readonly ILogger _logger;

        public AutomationSettingsService(ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<AutomationSettingsService>();
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// Replaces the cached tree with the file's contents; the Get methods call it only while
        /// the cache is null.
        /// </summary>
        private void GetAutomationSettingsXml()
        {
            _automationSettingsXML = XMLUtil.LoadXMLFile(_leapPathService.AutomationSettingsXMLPath);
        }

        /// <summary>
        /// Returns defaultReturnValue when the section is null, the element is missing or its text
        /// is empty, and otherwise converts the text with ToBoolean. For example, an empty
        /// &lt;CleanMatterBasedCache/&gt; under Outlook yields the caller's default of true, not
        /// false.
        /// </summary>
        private bool ElementValueToBoolean(XElement xml, string elementName, bool defaultReturnValue = false)
        {
            if (xml != null)
            {
                bool _hasValue = (!String.IsNullOrEmpty(xml.Element(elementName)?.Value));
                return (_hasValue) ? xml.Element(elementName).Value.ToBoolean() : defaultReturnValue;

            }
            return defaultReturnValue;
        }

        /// <summary>
        /// Same lookup as ElementValueToBoolean but converts with ToInteger. For example, a missing
        /// MaxActivityPropertyTime yields the caller's 360, while an element holding 0 yields 0.
        /// </summary>
        private int ElementValueToInt(XElement xml, string elementName, int defaultReturnValue = 0)
        {
            if (xml != null)
            {
                bool _hasValue = (!String.IsNullOrEmpty(xml.Element(elementName)?.Value));
                return (_hasValue) ? xml.Element(elementName).Value.ToInteger() : defaultReturnValue;

            }
            return defaultReturnValue;
        }

        /// <summary>
        /// If the General section is absent, generalXml is null and every field takes its default,
        /// so an empty file still produces a model. Any exception, such as the tree still being
        /// null after loading, is logged, and the model is returned with whatever fields were set
        /// before the failure.
        /// </summary>
        public AutomationGeneralSettings GetGeneralSettings()
        {
            AutomationGeneralSettings model = new AutomationGeneralSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var generalXml = _automationSettingsXML.Element(GENERAL_XML_NAME);
                model.DebugQueueHistoryLimit = ElementValueToInt(generalXml, "DebugHistoryLimit", 0);
                model.MaxSearchRecords = ElementValueToInt(generalXml, "MaxSearchRecords", 0);
                model.WriteDebugView = ElementValueToBoolean(generalXml, "WriteDebugView");
                model.SendDebugEmails = ElementValueToBoolean(generalXml, "SendDebugEmails");
                model.DebugEmailsSentForUser = ElementValueToBoolean(generalXml, "DebugEmailsSentForUser");
                model.SkipSavingDraftOnTimeAndSend = ElementValueToBoolean(generalXml, "SkipSavingDraftOnTimeAndSend");
                // The stored value is the enum's integer, matching UpdateGeneralSettings, which
                // writes (int)DocListSource; a missing element casts 0 to the enum.
                model.DocListSource = (ElvoBexDocListSource)ElementValueToInt(generalXml, "DocListSource");
                


            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        public AutomationInsertFieldSettings GetInsertFieldSettings()
        {
            AutomationInsertFieldSettings model = new AutomationInsertFieldSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                // Element names in the file can differ from the model's property names, here and
                // in other sections; for example, HiddenFieldsVisible feeds ShowHiddenFields.
                // Renaming either side means changing both the Get and the Update.
                var generalXml = _automationSettingsXML.Element(INSERT_FIELD_XML_NAME);
                model.ShowHiddenFields = ElementValueToBoolean(generalXml, "HiddenFieldsVisible");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        public AutomationExcelSettings GetExcelSettings()
        {
            AutomationExcelSettings model = new AutomationExcelSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var generalXml = _automationSettingsXML.Element(EXCEL_XML_NAME);
                model.ScreenUpdating = ElementValueToBoolean(generalXml, "ScreenUpdating");
                model.PromptForReasonOnDocumentSave = ElementValueToBoolean(generalXml, "PromptReasonOnDocumentSave");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        public AutomationSuggestedSearchSettings GetSuggestedSearchSettings()
        {
            AutomationSuggestedSearchSettings model = new AutomationSuggestedSearchSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var generalXml = _automationSettingsXML.Element(SUGGESTED_SEARCH_XML_NAME);
                model.Enabled = ElementValueToBoolean(generalXml, "Enabled");
                model.IncludeSubject = ElementValueToBoolean(generalXml, "IncludeSubject");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }


        public AutomationWordSettings GetWordSettings()
        {
            AutomationWordSettings model = new AutomationWordSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var wordXml = _automationSettingsXML.Element(WORD_XML_NAME);
                // AutoSaveTemplates and MailingsTabVisible are the stored names for
                // SaveTemplatesOnClose and ShowMailingsTab, and PromptReasonOnDocumentSave is the
                // stored name for PromptForReasonOnDocumentSave; UpdateWordSettings writes the
                // same names.
                model.SaveTemplatesOnClose = ElementValueToBoolean(wordXml, "AutoSaveTemplates");
                model.LEAPTabAsDefault = ElementValueToBoolean(wordXml, "LEAPTabAsDefault");
                model.ScreenUpdating = ElementValueToBoolean(wordXml, "ScreenUpdating");
                model.ShowMailingsTab = ElementValueToBoolean(wordXml, "MailingsTabVisible");
                model.ShowPrintDialog = ElementValueToBoolean(wordXml, "ShowPrintDialog");
                model.UpdateFieldsAtPrint = ElementValueToBoolean(wordXml, "UpdateFieldsAtPrint");
                model.ShowConditionalFields = ElementValueToBoolean(wordXml, "ShowConditionalFields");
                model.ShadeContentControlFields = ElementValueToBoolean(wordXml, "ShadeContentControlFields");
                model.PromptForReasonOnDocumentSave = ElementValueToBoolean(wordXml, "PromptReasonOnDocumentSave");
                model.ApplyFieldShadingOnDocumentOpen = ElementValueToBoolean(wordXml, "ApplyFieldShadingOnDocumentOpen");
                model.ApplyFieldShadingPrompt = ElementValueToBoolean(wordXml, "ApplyFieldShadingPrompt");
                model.FieldHighlightContentControlLimit = ElementValueToInt(wordXml, "FieldHighlightContentControlLimit",0);
                model.PromptForReasonOnDocumentSave = ElementValueToBoolean(wordXml, "PromptReasonOnDocumentSave");
                // Parses the stored name case-insensitively, so AlwaysSave and alwayssave both
                // match. A missing element gives null, which TryParse rejects, and the model falls
                // back to alwaysSave. Enum.TryParse also accepts a numeric string, which parses to
                // that numeric enum value.
                var result = Enum.TryParse(wordXml.Element("PromptDocumentSavingBehaviorSelection")?.Value, true, out SaveDocumentBehavior saveDocumentBehavior);
                model.PromptDocumentBehaviorSelection = result ? saveDocumentBehavior : SaveDocumentBehavior.alwaysSave;


            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        public AutomationOutlookSettings GetOutlookSettings()
        {
            AutomationOutlookSettings model = new AutomationOutlookSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var outlookXml = _automationSettingsXML.Element(OUTLOOK_XML_NAME);
                model.AutoRouting = ElementValueToBoolean(outlookXml, "AutoRouting");
                model.CleanContactsAtStartup = ElementValueToBoolean(outlookXml, "CleanContactsAtStartup");
                // CleanMatterBasedCache, AssignLeapCategoryToEmails and
                // EnableAutoTimeForAttachments default to true, so these options are on unless the
                // file sets them; the other Outlook booleans default to false.
                model.CleanMatterBasedCache = ElementValueToBoolean(outlookXml, "CleanMatterBasedCache", defaultReturnValue: true);
                model.UseOutlookAddressBook = ElementValueToBoolean(outlookXml, "UseOutlookAddressBook");
                model.CloseAssignedEmail = ElementValueToBoolean(outlookXml, "CloseAssignedEmail");
                // The file stores CreateDocumentCompletesTask under the element name
                // GenerateDocCompletesTask.
                model.CreateDocumentCompletesTask = ElementValueToBoolean(outlookXml, "GenerateDocCompletesTask");
                model.MoveAssignedTask = ElementValueToBoolean(outlookXml, "MoveAssignedTask");
                model.MoveAssignedEmail = ElementValueToBoolean(outlookXml, "MoveAssignedEmail");
                model.OutlookDebugMode = ElementValueToBoolean(outlookXml, "OutlookDebugMode");
                model.IncludeClientNameInSubject = ElementValueToBoolean(outlookXml, "IncludeClientNameInSubject");
                model.AssignLeapCategoryToEmails = ElementValueToBoolean(outlookXml, "AssignLeapCategoryToEmails", defaultReturnValue: true);
                model.EnableAutoTimeForAttachments = ElementValueToBoolean(outlookXml, "EnableAutoTimeForAttachments", defaultReturnValue: true);
                // These integer defaults apply when the element is missing or empty: 360 for
                // MaxActivityPropertyTime and 10 for PreviewMailAutotimeEntryMinSeconds.
                model.MaxActivityPropertyTime = ElementValueToInt(outlookXml, "MaxActivityPropertyTime", 360);
                model.PreviewMailAutotimeEntryMinSeconds = ElementValueToInt(outlookXml, "PreviewMailAutotimeEntryMinSeconds", 10);
                model.SetCurrentDateToEmails = ElementValueToBoolean(outlookXml, "SetCurrentDateToEmails");
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        public AutomationConditionalFieldsSettings GetConditionalFieldsSettings()
        {
            AutomationConditionalFieldsSettings model = new AutomationConditionalFieldsSettings();
            try
            {
                if (_automationSettingsXML == null) GetAutomationSettingsXml();
                var conditionalFieldXml = _automationSettingsXML.Element(CONDITONAL_FIELDS_XML_NAME);
                // Defaults to true, so the instructions pane shows when the section or the element
                // is absent.
                model.ShowInstructionsPane = ElementValueToBoolean(conditionalFieldXml, "ShowInstructionsPane", defaultReturnValue: true);

            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return model;
        }

        /// <summary>
        /// Requires the tree to have been loaded by an earlier Get call; with a null tree the
        /// Remove call throws, the catch logs it and nothing changes. Changes stay in memory until
        /// SaveAutomationSettings.
        /// </summary>
        public void UpdateGeneralSettings(AutomationGeneralSettings settings)
        {
            try
            {
                // Removes every General child, not just the first, so a file with duplicate
                // sections ends up with exactly one after the Add.
                _automationSettingsXML.Elements().Where(x => x.Name == GENERAL_XML_NAME).Remove();
                // string.Format renders the bools as True or False and the ints as digits.
                // DocListSource is written as its integer so that GetGeneralSettings can read it
                // back with ElementValueToInt. XElement.Parse drops the indentation whitespace.
                var _xml = string.Format(@"<{0}>
                                               <DebugHistoryLimit>{1}</DebugHistoryLimit>
                                               <DocListSource>{2}</DocListSource>
                                               <MaxSearchRecords>{3}</MaxSearchRecords>
                                               <WriteDebugView>{4}</WriteDebugView>
                                               <SendDebugEmails>{5}</SendDebugEmails>
                                               <DebugEmailsSentForUser>{6}</DebugEmailsSentForUser>
                                               <SkipSavingDraftOnTimeAndSend>{7}</SkipSavingDraftOnTimeAndSend>                                             
                                           </{8}>", GENERAL_XML_NAME, settings.DebugQueueHistoryLimit, (int)settings.DocListSource, settings.MaxSearchRecords, settings.WriteDebugView, settings.SendDebugEmails, settings.DebugEmailsSentForUser, settings.SkipSavingDraftOnTimeAndSend, GENERAL_XML_NAME);

                // Add appends the rebuilt section as the root's last child, so an update moves
                // that section to the end of the saved file.
                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateInsertFieldSettings(AutomationInsertFieldSettings settings)
        {
            try
            {
                // Same remove-then-append pattern as UpdateGeneralSettings; HiddenFieldsVisible is
                // the name GetInsertFieldSettings reads.
                _automationSettingsXML.Elements().Where(x => x.Name == INSERT_FIELD_XML_NAME).Remove();
                var _xml = string.Format(@"<{0}>
                                               <HiddenFieldsVisible>{1}</HiddenFieldsVisible>                                             
                                       </{2}> ", INSERT_FIELD_XML_NAME, settings.ShowHiddenFields, INSERT_FIELD_XML_NAME);

                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateExcelSettings(AutomationExcelSettings settings)
        {
            try
            {
                _automationSettingsXML.Elements().Where(x => x.Name == EXCEL_XML_NAME).Remove();
                var _xml = string.Format(@"<{0}>
                                               <ScreenUpdating>{1}</ScreenUpdating>
                                               <PromptReasonOnDocumentSave>{2}</PromptReasonOnDocumentSave>                                             
                                           </{3}> ", EXCEL_XML_NAME, settings.ScreenUpdating, settings.PromptForReasonOnDocumentSave, EXCEL_XML_NAME);

                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateWordSettings(AutomationWordSettings settings)
        {
            try
            {
                _automationSettingsXML.Elements().Where(x => x.Name == WORD_XML_NAME).Remove();
                // Placeholder indexes map by position to the argument list, so adding an element
                // means inserting its argument at the matching position and renumbering the
                // closing tag's index. PromptDocumentBehaviorSelection is written by enum name via
                // ToString, the form GetWordSettings parses back with Enum.TryParse.
                var _xml = string.Format(@"<{0}>
                                               <AutoSaveTemplates>{1}</AutoSaveTemplates>
                                               <LEAPTabAsDefault>{2}</LEAPTabAsDefault>
                                               <MailingsTabVisible>{3}</MailingsTabVisible>
                                               <ScreenUpdating>{4}</ScreenUpdating>
                                               <ShowPrintDialog>{5}</ShowPrintDialog>
                                               <UpdateFieldsAtPrint>{6}</UpdateFieldsAtPrint>
                                               <ShowConditionalFields>{7}</ShowConditionalFields>
                                               <ShadeContentControlFields>{8}</ShadeContentControlFields>
                                               <PromptReasonOnDocumentSave>{9}</PromptReasonOnDocumentSave>
                                               <ApplyFieldShadingOnDocumentOpen>{10}</ApplyFieldShadingOnDocumentOpen>
                                               <ApplyFieldShadingPrompt>{11}</ApplyFieldShadingPrompt>
                                               <FieldHighlightContentControlLimit>{12}</FieldHighlightContentControlLimit>
                                               <PromptReasonOnDocumentSave>{13}</PromptReasonOnDocumentSave>                                               
                                               <PromptDocumentSavingBehaviorSelection>{14}</PromptDocumentSavingBehaviorSelection>                                             
                                           </{15}> ", WORD_XML_NAME, settings.SaveTemplatesOnClose, settings.LEAPTabAsDefault, settings.ShowMailingsTab, settings.ScreenUpdating, settings.ShowPrintDialog, settings.UpdateFieldsAtPrint, settings.ShowConditionalFields, settings.ShadeContentControlFields, settings.PromptForReasonOnDocumentSave,settings.ApplyFieldShadingOnDocumentOpen, settings.ApplyFieldShadingPrompt,settings.FieldHighlightContentControlLimit, settings.PromptForReasonOnDocumentSave, settings.PromptDocumentBehaviorSelection.ToString(), WORD_XML_NAME);

                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateOutlookSettings(AutomationOutlookSettings settings)
        {
            try
            {
                _automationSettingsXML.Elements().Where(x => x.Name == OUTLOOK_XML_NAME).Remove();
                // The elements are written in a different order from the one GetOutlookSettings
                // reads them in; this does no harm because reads look elements up by name. What
                // must stay aligned is each placeholder with its argument; for example, {5} is
                // CreateDocumentCompletesTask, written as GenerateDocCompletesTask.
                var _xml = string.Format(@"<{0}>
                                               <AutoRouting>{1}</AutoRouting>
                                               <CleanContactsAtStartup>{2}</CleanContactsAtStartup>
                                               <CleanMatterBasedCache>{3}</CleanMatterBasedCache>
                                               <CloseAssignedEmail>{4}</CloseAssignedEmail>
                                               <GenerateDocCompletesTask>{5}</GenerateDocCompletesTask>
                                               <MoveAssignedTask>{6}</MoveAssignedTask>
                                               <MoveAssignedEmail>{7}</MoveAssignedEmail>
                                               <UseOutlookAddressBook>{8}</UseOutlookAddressBook>
                                               <OutlookDebugMode>{9}</OutlookDebugMode>
                                               <IncludeClientNameInSubject>{10}</IncludeClientNameInSubject>
                                               <AssignLeapCategoryToEmails>{11}</AssignLeapCategoryToEmails> 
                                               <EnableAutoTimeForAttachments>{12}</EnableAutoTimeForAttachments>
                                               <MaxActivityPropertyTime>{13}</MaxActivityPropertyTime>
                                               <PreviewMailAutotimeEntryMinSeconds>{14}</PreviewMailAutotimeEntryMinSeconds>
                                               <SetCurrentDateToEmails>{15}</SetCurrentDateToEmails>
                                           </{16}>", OUTLOOK_XML_NAME, settings.AutoRouting, settings.CleanContactsAtStartup, settings.CleanMatterBasedCache, settings.CloseAssignedEmail, settings.CreateDocumentCompletesTask, settings.MoveAssignedTask, settings.MoveAssignedEmail, settings.UseOutlookAddressBook, settings.OutlookDebugMode, settings.IncludeClientNameInSubject,settings.AssignLeapCategoryToEmails,settings.EnableAutoTimeForAttachments,settings.MaxActivityPropertyTime,settings.PreviewMailAutotimeEntryMinSeconds, settings.SetCurrentDateToEmails, OUTLOOK_XML_NAME);
                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateSuggestedSearchSettings(AutomationSuggestedSearchSettings settings)
        {
            try
            {
                // Same remove-then-append pattern; Enabled and IncludeSubject are the names
                // GetSuggestedSearchSettings reads.
                _automationSettingsXML.Elements().Where(x => x.Name == SUGGESTED_SEARCH_XML_NAME).Remove();
                var _xml = string.Format(@"<{0}>
                                               <Enabled>{1}</Enabled>
                                               <IncludeSubject>{2}</IncludeSubject>                                             
                                           </{3}>", SUGGESTED_SEARCH_XML_NAME, settings.Enabled, settings.IncludeSubject, SUGGESTED_SEARCH_XML_NAME);

                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        public void UpdateConditionalFieldsSettings(AutomationConditionalFieldsSettings settings)
        {
            try
            {
                // Same remove-then-append pattern; ShowInstructionsPane is the name
                // GetConditionalFieldsSettings reads with a default of true.
                _automationSettingsXML.Elements().Where(x => x.Name == CONDITONAL_FIELDS_XML_NAME).Remove();
                var _xml = string.Format(@"<{0}>
                                               <ShowInstructionsPane>{1}</ShowInstructionsPane>                                             
                                       </{2}> ", CONDITONAL_FIELDS_XML_NAME, settings.ShowInstructionsPane, CONDITONAL_FIELDS_XML_NAME);

                _automationSettingsXML.Add(XElement.Parse(_xml));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }
        /// <summary>
        /// Writes the cached tree, including any Update changes, back to the path it was loaded
        /// from. It has no try block, so a tree never loaded by a Get call, or a failed write,
        /// throws to the caller.
        /// </summary>
        public void SaveAutomationSettings()
        {
            _automationSettingsXML.Save(_leapPathService.AutomationSettingsXMLPath);
        }

        /// <summary>
        /// Reads a separate preferences file on every access instead of using the cached settings
        /// tree. It is true only when Preferences/ContentDevelopment/Enabled under the root holds
        /// true in any letter case. A missing element at any level, other text such as 1, or a load
        /// failure gives false.
        /// </summary>
        public bool ContentDevelopmentEnabled
        {
            get
            {
                bool result = false;
                try
                {
                    var prefRecordXml = XMLUtil.LoadXMLFile(_leapPathService.PrefRecordXMLPath);
                    string available = prefRecordXml.Element("Preferences")?.Element("ContentDevelopment")?.Element("Enabled")?.Value;
                    if (String.IsNullOrEmpty(available) == false)
                    {
                        if (available.ToLower() == "true") result = true;
                    }

                    return result;
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }

                return result;
            }
        }

    }
}

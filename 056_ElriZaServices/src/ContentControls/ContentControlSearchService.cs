/*
 * Searches a Word document's content controls for a keyword, matching either the control title or,
 * optionally, the data mapping stored as JSON in the control's Tag. Search lower-cases and trims
 * the keyword, collects every control through ContentControlUtils and passes them to
 * SearchInContentControlList. That method tests each control with IsMappingMatch, which uses
 * ParseTag, and falls back to a title match. Search stores the document info in a field shared
 * with SearchInContentControlList, which wraps each matched control in a
 * ContentControlSearchResult. Search must therefore run before SearchInContentControlList on each
 * call.
 */
using ElriZa.Content.Interop;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace ElriZa.Services.ContentControls
{
    public partial class ContentControlSearchService : IContentControlSearchService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// The JSON property reader is created on first use, so a search that never parses a tag
        /// never builds one.
        /// </summary>
        private Lazy<IJObjectReader> _jObjectReader = new Lazy<IJObjectReader>(() => new JObjectReader());

        public ContentControlSearchService()
        {
            _logger = LoggerFactory.Create<ContentControlSearchService>();
        }

        /// <summary>
        /// Returns an empty list when the keyword is blank after trimming or the document has no
        /// content controls. The keyword must not be null, because Trim is called on it before any
        /// check.
        /// </summary>
        public List<ContentControlSearchResult> Search(ITalveRexumentInfo talveRexumentInfo, string keyword, bool searchInMapping)
        {
            // Kept in a field because SearchInContentControlList builds each result from it rather
            // than taking it as a parameter.
            _talveRexumentInfo = talveRexumentInfo;
            List<ContentControlSearchResult> contentControlInfositions = new List<ContentControlSearchResult>();
            keyword = keyword.Trim().ToLower(); // case insensitive search

            if (!string.IsNullOrEmpty(keyword))
            {
                var allContentControls = ContentControlUtils.GetAllContentControls(talveRexumentInfo.WordDocument);
                if (allContentControls.Count > 0)
                {
                    contentControlInfositions = SearchInContentControlList(allContentControls, keyword, searchInMapping);
                }
            }
            return contentControlInfositions;
        }

        /// <summary>
        /// Returns true when the control's Tag parses as JSON and its "mapping" value, shaped by
        /// "mappingType", equals the already lower-cased keyword exactly. Tags that are empty or
        /// not JSON never match.
        /// </summary>
        private bool IsMappingMatch(ContentControl contentControl, string targetMapping)
        {
            JObject mappingJObj = ParseTag(contentControl.Tag);
            if (mappingJObj != null)
            {
                var mappingType = _jObjectReader.Value.ReadProperty(mappingJObj, "mappingType");
                // The mapping is lower-cased just below, and the keyword was lower-cased in
                // Search, so the comparison ignores case.
                var xPath = _jObjectReader.Value.ReadProperty(mappingJObj, "mapping");

                // ToLower for case insensitive search
                xPath = xPath.ToLower();

                // A JsPath mapping matches either the full path or only the part after the first
                // "list[0]". For example, "matter.parties.list[0]" with fieldName "Name" becomes
                // "matter.parties.list[0].name". The keyword ".name" then matches the trimmed
                // tail.
                if (mappingType == "LEAPJsPath")
                {
                    var fieldName = _jObjectReader.Value.ReadProperty(mappingJObj, "fieldName");
                    if (!string.IsNullOrEmpty(fieldName))
                    {
                        xPath = xPath + "." + fieldName.ToLower();
                    }

                    if (xPath == targetMapping)
                    {
                        return true;
                    }
                    else if (xPath.Contains("list[0]."))
                    {
                        // Cutting at the index of "list[0]." plus the length of "list[0]" keeps
                        // the dot, so the remainder starts with "." as in ".name".
                        xPath = xPath.Substring(xPath.IndexOf("list[0].") + "list[0]".Length);

                        if (xPath == targetMapping) // if lookup and match for array of objects. example: .fieldname
                        {
                            return true;
                        }
                    }
                }
                else if (mappingType == "LEAPTemplateData")
                {
                    // Bare keywords are expanded to full template-data XPaths. "client" becomes
                    // "/ns0:leaptemplatedata[1]/ns0:client" and "@name" becomes
                    // "/ns0:leaptemplatedata[1]/@name".
                    if (!targetMapping.StartsWith("/ns0:leaptemplatedata[1]"))
                    {
                        if (targetMapping.StartsWith("@"))
                        {
                            targetMapping = "/ns0:leaptemplatedata[1]/" + targetMapping;
                        }
                        else
                        {
                            targetMapping = "/ns0:leaptemplatedata[1]/ns0:" + targetMapping;
                        }
                    }

                    var fieldName = _jObjectReader.Value.ReadProperty(mappingJObj, "fieldName");
                    if (!string.IsNullOrEmpty(fieldName))
                    {
                        // A field name turns the mapping into an attribute on the first item, for
                        // example "...[1]/ns0:item[1]/@Name". This fieldName is appended without
                        // lower-casing.
                        xPath = xPath + "[1]/ns0:item[1]/@" + fieldName;
                    }

                    if (xPath == targetMapping)
                    {
                        return true;
                    }
                }
                else
                {
                    if (xPath == targetMapping)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Returns null for a null or whitespace tag and for text that is not valid JSON. The parse
        /// error is logged and not rethrown, so one bad tag does not stop the search.
        /// </summary>
        private JObject ParseTag(string tag)
        {
            JObject jTempObj = null;
            if (!string.IsNullOrWhiteSpace(tag))
            {
                try
                {
                    jTempObj = JObject.Parse(tag);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "Tag is not a JObject");
                }
            }
            return jTempObj;
        }

        /// <summary>
        /// Keeps the order of the input list. Each control is added at most once, because the title
        /// check only runs when the mapping check fails.
        /// </summary>
        private List<ContentControlSearchResult> SearchInContentControlList(IList<ContentControl> contentControls, string keyword, bool searchInMapping)
        {
            List<ContentControlSearchResult> contentControlInfositions = new List<ContentControlSearchResult>();
            List<ContentControl> matchedCCList = new List<ContentControl>();

            foreach (var contentControl in contentControls)
            {
                // With mapping search on, a control matches on either its mapping or a
                // case-insensitive substring of its title. With it off, only the title is checked.
                if (searchInMapping)
                {
                    if (IsMappingMatch(contentControl, keyword))
                    {
                        matchedCCList.Add(contentControl);
                    }
                    else if (!string.IsNullOrEmpty(contentControl.Title) && contentControl.Title.ToLower().Contains(keyword))
                    {
                        matchedCCList.Add(contentControl);
                    }
                }
                else
                {
                    if (!string.IsNullOrEmpty(contentControl.Title) && contentControl.Title.ToLower().Contains(keyword))
                    {
                        matchedCCList.Add(contentControl);
                    }
                }
            }
            // Results are created in a second pass, after all matching is done, from the document
            // info stored by Search.
            foreach (var contentControl in matchedCCList)
            {
                var pos = new ContentControlSearchResult(_talveRexumentInfo, contentControl);
                contentControlInfositions.Add(pos);
            }
            return contentControlInfositions;
        }
    }
}

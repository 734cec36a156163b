/*
 * Builds and maintains a block of document share links inside an HTML email body, and later swaps
 * those placeholder links for real share URLs. AddPlaceHolderLinksToBody renders each link as an
 * anchor whose title is PLACEHOLDER_NAME and whose query string carries the document id, share
 * type, file name, extension and convert option; it lays them out three per row in a table with id
 * DivObvoLioLinks and places that table before the mail signature or at the end of the body.
 * GetPlaceHolderNodes and GetDocumentPlaceholderLinks read those anchors back, so
 * RemovePlaceholderLinksFromBody can rebuild the block from what the body already holds.
 * ProcessPlaceHolderLinksAsync then shares the documents through the integrator API and writes
 * each returned URL into the matching anchor's href.
 */
using HtmlAgilityPack;
using ElriZa.Services;
using ElriZa.Services.Communication;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System.Web;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class ObvoLioShareService : IObvoLioShareService
    {
        private const string PLACEHOLDER_NAME = "ObvoLio Document Link";
        private const string PLACEHOLDER_CONTAINER_ID = "DivObvoLioLinks";
        private const string LC_LINK_BG_COLOR = "#EEEEEE";
        private const string LC_CONTAINER_BG_COLOR = "#F9F9F9";
        private const string FONT_FAMILY = "Segoe UI";
        private const string FOOTER_LINK_FONT_COLOR = "#6B6B6B";
        private const string OBVOLIO_LINK_FONT_COLOR = "#444444";
        private const string OBVOLIO_LINK_CONTAINER_BORDER_COLOR = "#D8D8D8";
        private const string OBVOLIO_LOGO = "https://cdn.vendor.example/gui/brand-assets/obvolio/logos/obvolio-icon.png";
        /// <summary>
        /// Supplies the white-label settings and performs the share calls.
        /// </summary>
        private readonly IObvoLioIntegratorApiService _obvoLioIntegratorApiService;
        private readonly IDocsApiService _docsApiService;
        private readonly Logging.ILogger _logger;
        private readonly ILeapPathService _leapPathService;
        private readonly string _headerStyle = "font-family: Segoe UI;padding-left:5px;padding-top:0px;padding-right:10px; color:#6D7278;font-style:normal;font-size:12px;font-weight:550;";
        private readonly string _footerLinkStyle = "font-size:12px;color:#6B6B6B;text-decoration:none";
        private readonly string _obvoLioLinkStyle = "color: #444444; font-family: Segoe UI; font-size:  14px; text-decoration: none";
        private readonly string _obvoLioLinkContainerStyle = "width:340px;padding:5px;border: 1px solid #D8D8D8;background-color:#EEEEEE;";
        /// <summary>
        /// Number of link cells per table row; it also sets the colspan of the header row and of
        /// the filler cell that pads a short last row.
        /// </summary>
        private readonly int _itemsPerRow = 3;

        public ObvoLioShareService(
            IObvoLioIntegratorApiService obvoLioIntegratorApiService,
            IDocsApiService docsApiService,
            ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<ObvoLioShareService>();
            _obvoLioIntegratorApiService = obvoLioIntegratorApiService;
            _docsApiService = docsApiService;
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// Both parser options repair loose markup such as nested or unclosed tags, so bodies from
        /// mail clients still give a usable DOM; ProcessPlaceHolderLinksAsync sets the same two
        /// options inline instead of calling this.
        /// </summary>
        private HtmlDocument CreateHTMLDocument(string htmlString)
        {
            HtmlDocument htmlDoc = new HtmlDocument() 
            { 
                OptionFixNestedTags = true, 
                OptionAutoCloseOnEnd = true 
            };
            htmlDoc.LoadHtml(htmlString);
            return htmlDoc;
        }

        /// <summary>
        /// Returns null, not the original body, when the body has no placeholder anchors or none of
        /// them parse into links, so callers must handle null. Otherwise it drops each link whose
        /// Id is in idsToRemove and rebuilds the block from the rest through
        /// AddPlaceHolderLinksToBody, which removes the table entirely when nothing is left.
        /// </summary>
        public async Task<string> RemovePlaceholderLinksFromBody(string htmlBody, List<string> idsToRemove, string firmId, bool includingSharedDocuments, string leapToken)
        {
            string updatedHtmlBody = null;
            HtmlDocument htmlDoc = CreateHTMLDocument(htmlBody);
            HtmlNodeCollection placeholderNodes = GetPlaceHolderNodes(htmlDoc);

            if (placeholderNodes != null && placeholderNodes.Count > 0)
            {
                var obvoLioLinks = await GetDocumentPlaceholderLinks(placeholderNodes, includingSharedDocuments, leapToken);

                if (obvoLioLinks != null && obvoLioLinks.Count > 0)
                {
                    // Matching is on the document id alone, so every link for a removed id goes,
                    // whatever its share type or convert option.
                    obvoLioLinks = obvoLioLinks.Where(l => !idsToRemove.Contains(l.Id)).ToList();
                    updatedHtmlBody = await AddPlaceHolderLinksToBody(htmlBody, obvoLioLinks, firmId, includingSharedDocuments, leapToken);
                }
            }

            return updatedHtmlBody;
        }

        /// <summary>
        /// Renders linkRequests as a complete link table and then either swaps it into the body's
        /// existing table or inserts it as a new one. The white-label settings only decide whether
        /// the branded header and footer are included.
        /// </summary>
        public async Task<string> AddPlaceHolderLinksToBody(string htmlBody, List<ObvolioPlaceholderLink> linkRequests, string firmId, bool includingSharedDocuments, string leapToken)
        {
            var whiteLabel = await _obvoLioIntegratorApiService.GetWhiteLabelSettingsAsync(firmId, leapToken);

            // A settings object without a ThemeSetting counts as not white-labeled, so the branded
            // label is still shown.
            bool isWhiteLabeled = whiteLabel != null && whiteLabel.ThemeSetting != null;
            string obvoLioTableString = GenerateObvolioLinksTable(linkRequests, isWhiteLabeled);
            
            HtmlDocument lawConnecHtmlDoc = CreateHTMLDocument(obvoLioTableString);
            // The generated table carries PLACEHOLDER_CONTAINER_ID; this node is either moved into
            // the body or has its children copied into the existing table.
            HtmlNode obvoLioContainerNode = lawConnecHtmlDoc.GetElementbyId(PLACEHOLDER_CONTAINER_ID);

            HtmlDocument htmlDoc = CreateHTMLDocument(htmlBody);
            bool replaceExistingTable = false;
            HtmlNodeCollection placeholderNodes = GetPlaceHolderNodes(htmlDoc);

            if (placeholderNodes != null && placeholderNodes.Count > 0)
            {
                var obvoLioLinks = await GetDocumentPlaceholderLinks(placeholderNodes, includingSharedDocuments, leapToken);

                if (obvoLioLinks != null && obvoLioLinks.Count > 0)
                {
                    // The existing table is reused only when the body has placeholder anchors that
                    // parse into links and also has an element with the container id; a container
                    // without parsable links takes the insert path instead.
                    replaceExistingTable = htmlDoc.GetElementbyId(PLACEHOLDER_CONTAINER_ID) != null;
                }
            }

            if (replaceExistingTable)
            {
                // The existing table with the container id was found above when placeholder links
                // were parsed from the body.
                HtmlNode obvoLioTableNode = htmlDoc.GetElementbyId(PLACEHOLDER_CONTAINER_ID);
                // Emptying the table and then copying in the new children keeps its position in
                // the body; with an empty link list the table itself is removed rather than left
                // blank.
                obvoLioTableNode.RemoveAllChildren();

                if (linkRequests == null || linkRequests.Count() == 0)
                {
                    obvoLioTableNode.Remove();
                }
                else
                {
                    obvoLioTableNode.AppendChildren(obvoLioContainerNode.ChildNodes);
                }
            }
            else
            {
                HtmlNode obvoLioTableNode = htmlDoc.GetElementbyId(PLACEHOLDER_CONTAINER_ID);
                // A container that is not reused is renamed, so the newly inserted table is the
                // only element with PLACEHOLDER_CONTAINER_ID, which later GetElementbyId lookups
                // rely on.
                if (obvoLioTableNode != null)
                {
                    obvoLioTableNode.Id = "Old_LCTable";
                }
                // The new table goes just before the node found by GetSignatureContainerNode,
                // which keeps the links above the signature; if no signature is found it is
                // appended to the end of the body element.
                var emailSignatureNode = GetSignatureContainerNode(htmlDoc.DocumentNode.SelectSingleNode("//body"));
                if (emailSignatureNode != null)
                {
                    emailSignatureNode.ParentNode.InsertBefore(obvoLioContainerNode, emailSignatureNode);
                }
                else
                {
                    htmlDoc.DocumentNode.SelectSingleNode("//body").AppendChild(obvoLioContainerNode);
                }
            }
            return htmlDoc.DocumentNode.OuterHtml;
        }

        /// <summary>
        /// Searches depth-first, in document order, for the first descendant marked as a signature,
        /// either by the name _MailAutoSig or by a style of mso-bookmark:_MailAutoSig or
        /// mso-bookmark:_MailOriginal. For _MailOriginal it returns the grandparent, and otherwise
        /// the parent, as the node to insert before. Any exception during the walk is logged and
        /// null is returned, which sends the caller to the append-to-body path.
        /// </summary>
        private HtmlNode GetSignatureContainerNode(HtmlNode node)
        {
            HtmlNode result = null;
            try
            {
                foreach (HtmlNode child in node.ChildNodes)
                {
                    if ((child.Attributes["name"] != null && child.Attributes["name"].Value == "_MailAutoSig") ||
                        (child.Attributes["style"] != null && (child.Attributes["style"].Value == "mso-bookmark:_MailAutoSig" ||
                                                               child.Attributes["style"].Value == "mso-bookmark:_MailOriginal")))
                    {
                        if (child.Attributes["style"] != null && child.Attributes["style"].Value == "mso-bookmark:_MailOriginal")
                        {
                            return child.ParentNode.ParentNode;
                        }
                        return child.ParentNode;
                    }
                    else if (child.HasChildNodes)
                    {
                        result = GetSignatureContainerNode(child);
                    }

                    if (result != null)
                        return result;
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return result;
        }

        /// <summary>
        /// Builds rows three cells at a time: counter opens a &lt;tr&gt; at the first cell and
        /// closes it after the third. A short last row is padded with one cell spanning the missing
        /// columns, so four links give a full row of three, then a row with one link followed by
        /// &lt;td colspan=2 /&gt;. The rows are wrapped in the branded label table, or in a plain
        /// table when white-labeled, and then in the outer table that carries the container id.
        /// </summary>
        private string GenerateObvolioLinksTable(List<ObvolioPlaceholderLink> linkRequests, bool isWhiteLabeled)
        {
            StringBuilder obvoLioContainer = new StringBuilder();
            int counter = 0;
            foreach (var linkRequest in linkRequests)
            {
                counter++;
                if (counter == 1)
                {
                    obvoLioContainer.Append("<tr>");
                }
                obvoLioContainer.Append(@"<td width=""340"" style=""" + _obvoLioLinkContainerStyle + @""" >");
                obvoLioContainer.Append(CreatePlaceholderTable(linkRequest.Filename, linkRequest.FileExtension, linkRequest.Id, linkRequest.AccessType, linkRequest.ConvertOption));
                obvoLioContainer.Append("</td>");
                if (counter == _itemsPerRow)
                {
                    obvoLioContainer.Append("</tr>");
                    counter = 0;
                }
            }
            if (counter < _itemsPerRow && counter > 0)
            {
                obvoLioContainer.Append($"<td colspan={_itemsPerRow - counter} /></tr>");
            }

            string obvoLioTableContainer;
            if (!isWhiteLabeled)
            {
                obvoLioTableContainer = AddObvoLioLabel(obvoLioContainer.ToString());
            }
            else
            {
                obvoLioTableContainer = "<table>" + obvoLioContainer.ToString() + "</table>";
            }
            // This id must stay equal to PLACEHOLDER_CONTAINER_ID, because
            // AddPlaceHolderLinksToBody finds the generated table through that constant.
            obvoLioTableContainer = "<table id ='DivObvoLioLinks'><tr><td>" + obvoLioTableContainer + @"</td></tr><tr><td>&nbsp;</td></tr></table><p/>";
            return obvoLioTableContainer;
        }

        /// <summary>
        /// Shares every placeholder document with the recipients, rewrites each placeholder href to
        /// its share URL and returns the whole re-serialized document. Only anchors with documentId
        /// and shareType are processed, because GetDocumentPlaceholderLinks is called with its
        /// defaults. A body without placeholder anchors is still parsed and re-serialized, so
        /// markup repaired by the parser options can differ from the input. Any failure is logged
        /// and rethrown as ObvoLioException.
        /// </summary>
        public async Task<string> ProcessPlaceHolderLinksAsync(string htmlBody, string matterId, List<ObvoLioRecipient> shareRecipients, string leapToken)
        {
            try
            {
                HtmlDocument htmlDoc = new HtmlDocument()
                {
                    OptionFixNestedTags = true,
                    OptionAutoCloseOnEnd = true
                };

                htmlDoc.LoadHtml(htmlBody);
                HtmlNodeCollection placeholderNodes = GetPlaceHolderNodes(htmlDoc);

                if (placeholderNodes != null && placeholderNodes.Count > 0)
                {
                    var obvoLioLinks = await GetDocumentPlaceholderLinks(placeholderNodes);
                    var obvoLioLinkDocs = await ProcessPlaceHolderLinks(matterId, shareRecipients, obvoLioLinks, leapToken);

                    // With more than one recipient, ReplaceObvoLioLinks cuts each URL at its
                    // sharedTo parameter, because one body goes to all of them.
                    ReplaceObvoLioLinks(placeholderNodes, obvoLioLinkDocs, shareRecipients.Count > 1);
                }

                return htmlDoc.DocumentNode.OuterHtml;
            }
            catch (Exception e)
            {
                _logger.Error(e);
                throw new ObvoLioException("An error was encountered while sharing documents via ObvoLio. Please contact Contoso.", e.InnerException);
            }
        }

        /// <summary>
        /// Finds anchors by the title that CreatePlaceholderTable writes. HtmlAgilityPack's
        /// SelectNodes returns null rather than an empty collection when nothing matches, so
        /// callers check for null.
        /// </summary>
        private HtmlNodeCollection GetPlaceHolderNodes(HtmlDocument htmlDoc)
        {
            return htmlDoc.DocumentNode.SelectNodes($"//a[@title='{PLACEHOLDER_NAME}']");
        }

        /// <summary>
        /// Names longer than 40 characters become the first 40 plus "...", so a 50-character name
        /// shows as 43 characters; the full name stays in the link's query string.
        /// </summary>
        private string TrimFileName(string docName)
        {
            if (docName.Length > 40)
            {
                return docName.Substring(0, 40) + "...";
            }
            return docName;
        }

        /// <summary>
        /// Wraps the link rows in a table headed by the logo and label, with the header cell
        /// spanning _itemsPerRow columns to line up with the rows, and adds footer links whose
        /// targets depend on the country code.
        /// </summary>
        private string AddObvoLioLabel(string body)
        {
            return $@"<table cellspacing=""0"" cellspacing=""10"" style=""font-family: {FONT_FAMILY};background-color: {LC_CONTAINER_BG_COLOR}"">
                          <tr>
                            <td colspan=""{_itemsPerRow}"">
                                <table cellspacing=""0"" cellspacing=""0"">
                                    <tr>
                                        <td><img src=""{OBVOLIO_LOGO}"" width=""14"" height=""14""/></td>
                                        <td style=""{_headerStyle}"">SHARED & SECURED VIA OBVOLIO</td>
                                    </tr>
                                </table>
                            </td>    
                          </tr>
                          {body}
                      </table>
                      <div style=""font-family: {FONT_FAMILY}"">
                        <a href=""{GetTermsAndConditionsLink()}"" style=""{_footerLinkStyle}"">Terms & Conditions</a>&nbsp;&nbsp;
                        <a href=""{GetWhatIsObvolioLink()}"" style=""{_footerLinkStyle}"">What is ObvoLio</a>
                      </div>";
        }

        /// <summary>
        /// For each anchor, reads documentId from its href and takes the first returned document
        /// with that Id. An anchor with no matching document gets an empty href rather than keeping
        /// its placeholder URL.
        /// </summary>
        private void ReplaceObvoLioLinks(HtmlNodeCollection placeholderNodes, List<ObvoLioShareV2Document> docs, bool multipleRecipients)
        {
            foreach (HtmlNode hyperlink in placeholderNodes)
            {
                HtmlAttribute placeholderValue = hyperlink.Attributes["href"];
                UriBuilder uriBuilder = new UriBuilder(placeholderValue.Value);
                var query = HttpUtility.ParseQueryString(uriBuilder.Query);
                var docId = query["documentId"];
                var doc = docs.Where(d => d.Id == docId).FirstOrDefault();

                string newlcLinkUrl = "";
                if (doc != null)
                {
                    newlcLinkUrl = doc.Url;

                    if (multipleRecipients)
                    {
                        // IndexOf finds the start of the parameter name, and cutting at trimIndex
                        // - 1 also drops the separator before it, so "x?a=1&sharedTo=b" becomes
                        // "x?a=1". A match at index 0, or no match, leaves the URL unchanged.
                        var trimIndex = newlcLinkUrl.IndexOf("sharedTo");
                        if (trimIndex > 0)
                        {
                            newlcLinkUrl = newlcLinkUrl.Substring(0, trimIndex - 1);
                        }
                    }
                }

                placeholderValue.Value = newlcLinkUrl;
            }
        }

        /// <summary>
        /// Makes one share call for each pair of a distinct access type and a distinct convert
        /// option, passing the distinct ids for that pair. The pairs form the full cross product,
        /// so links using two access types and two convert options lead to four calls, even if only
        /// two of those pairs occur, and the others carry an empty id list. Null responses are
        /// skipped, and each response's documents are de-duplicated by Id before they are
        /// collected, although the same Id can still appear once per call.
        /// </summary>
        private async Task<List<ObvoLioShareV2Document>> ProcessPlaceHolderLinks(string matterId, List<ObvoLioRecipient> shareRecipients, List<ObvolioPlaceholderLink> obvolioPlaceholderLinks, string leapToken)
        {
            var shareTypes = obvolioPlaceholderLinks.Select(n => n.AccessType).Distinct().ToList();
            var convertOptions = obvolioPlaceholderLinks.Select(n => n.ConvertOption).Distinct().ToList();
            List<ObvoLioShareV2Document> obvoLioLinkDocs = new List<ObvoLioShareV2Document>();

            foreach (var accessType in shareTypes)
            {
                foreach (var convertOption in convertOptions)
                {
                    var ids = obvolioPlaceholderLinks.Where(n => n.AccessType == accessType && n.ConvertOption == convertOption).Select(n => n.Id).Distinct().ToList();
                    var response = await _obvoLioIntegratorApiService.PostShareMessageV2Async(matterId, ids, shareRecipients, accessType, convertOption, leapToken);
                    if (response != null)
                    {
                        var docs = response.Documents.GroupBy(d => d.Id).Select(d => d.First()).ToList();
                        obvoLioLinkDocs.AddRange(docs);
                    }
                }
            }

            return obvoLioLinkDocs;
        }
        
        /// <summary>
        /// Turns placeholder anchors into link requests in document order and skips anchors that
        /// fit neither case. An href with a documentId and a non-empty shareType is read entirely
        /// from its query string, and int.Parse throws if shareType is not an integer. Other hrefs
        /// are used only when includingSharedDocuments is set: a path containing "document/" gives
        /// its last segment as the id, the name and extension come from the docs API, and the link
        /// gets Download access and the Original convert option.
        /// </summary>
        private async Task<List<ObvolioPlaceholderLink>> GetDocumentPlaceholderLinks(HtmlNodeCollection placeholderNodes, bool includingSharedDocuments = false, string leapToken = "")
        {
            List<ObvolioPlaceholderLink> obvolioPlaceholderLinks = new List<ObvolioPlaceholderLink>();
            foreach (HtmlNode hyperlink in placeholderNodes)
            {
                UriBuilder uriBuilder = new UriBuilder(hyperlink.Attributes["href"].Value);
                var query = HttpUtility.ParseQueryString(uriBuilder.Query);
                var documentId = query["documentId"];

                // LC Links have an id and required shareType        
                if (documentId != null && (!string.IsNullOrEmpty(query["shareType"])))
                {
                    var shareType = int.Parse(query["shareType"]);
                    var fileName = HttpUtility.UrlDecode(query["fileName"]);
                    var fileExt = query["fileExtension"];
                    var convertOption = query["convertOption"];

                    var linkRequest = new ObvolioPlaceholderLink
                    {
                        Id = documentId,
                        AccessType = (ObvoLioDocumentAccessType)shareType,
                        Filename = fileName,
                        FileExtension = fileExt,
                        ConvertOption = convertOption
                    };
                    obvolioPlaceholderLinks.Add(linkRequest);
                }
                else if (includingSharedDocuments)
                {
                    // Looks like a normal document link. Format: /matters/{matterId}/document/{documentId}
                    var path = uriBuilder.Path;
                    if (path.Contains("document/"))
                    {
                        var docId = path.Substring(path.LastIndexOf('/') + 1);
                        var docDetails = await _docsApiService.GetDocumentDetails(docId, leapToken);
                        var linkRequest = new ObvolioPlaceholderLink
                        {
                            Id = docId,
                            AccessType = ObvoLioDocumentAccessType.Download,
                            Filename = docDetails.DocumentName,
                            FileExtension = docDetails.Ext,
                            ConvertOption = "Original"
                        };
                        obvolioPlaceholderLinks.Add(linkRequest);
                    }
                }
            }

            return obvolioPlaceholderLinks;
        }
        
        /// <summary>
        /// Encodes each value into the query string that GetDocumentPlaceholderLinks later decodes;
        /// shareType is written as its integer value so that int.Parse can read it back.
        /// </summary>
        private string CreatePlaceholderHyperlink(string documentId, string fileName, string fileExt, ObvoLioDocumentAccessType shareType, string convertOption)
        {
            string obvoLioService = "http://lc";
            return $"{obvoLioService}?documentId={HttpUtility.UrlEncode(documentId)}&shareType={(int)shareType}&filename={HttpUtility.UrlEncode(fileName)}&fileExtension={HttpUtility.UrlEncode(fileExt)}&convertOption={HttpUtility.UrlEncode(convertOption)}";
        }

        private string CreatePlaceholderTable(string fileName, string fileExt, string documentId, ObvoLioDocumentAccessType shareType, string convertOption)
        {
            // A convert option containing "pdf", in any letter case, picks the PDF icon whatever
            // the file extension is.
            var fileTypeImagePath = GetFileTypeImageFilePath(convertOption.ToLower().Contains("pdf") ? "pdf" : fileExt);
            var hyperLinkName = CreatePlaceholderHyperlink(documentId, fileName, fileExt, shareType, convertOption);
            return $@"<table cellspacing=""0"" cellpadding=""0"">
                       <tr>
                         <td valign=""middle"" width=""40""><img src=""{fileTypeImagePath}"" width=""24"" height=""24""></td>
                         <td valign=""middle"" width=""300""><a href=""{hyperLinkName}"" title =""{PLACEHOLDER_NAME}"" style=""{_obvoLioLinkStyle}"">{WebUtility.HtmlEncode(TrimFileName(fileName))}</a></td>
                       </tr>
                      </table>";
        }

        /// <summary>
        /// Compares the upper-cased type against fixed groups: DOC/DOCX/RTF, XLS/XLSX, MSG,
        /// PDF/NOTAPPLICABLE/NA and ZIP. Any other type, including an empty one, falls back to the
        /// generic image icon.
        /// </summary>
        private string GetFileTypeImageFilePath(string fileType)
        {
            fileType = fileType.ToUpper();

            if (fileType == "DOC" | fileType == "DOCX" | fileType == "RTF")
            {
                return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-doc.png";
            }
            else if (fileType == "XLS" | fileType == "XLSX")
            {
                return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-excel.png";
            }
            else if (fileType == "MSG")
            {
                return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-email-sent.png";
            }
            else if (fileType == "PDF" | fileType == "NOTAPPLICABLE" | fileType == "NA")
            {
                return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-pdf.png";
            }
            else if (fileType == "ZIP")
            {
                return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-zip-folder-24.png";
            }

            return "https://cdn.vendor.example/gui/images/doctype/png/1x/doctype-image.png";
        }

        /// <summary>
        /// Picks the help article by the numeric country code; any code without its own case gets
        /// the AU article.
        /// </summary>
        public string GetWhatIsObvolioLink()
        {
            switch (_leapPathService.CountryCode)
            {
                case (byte)CountryCode.AU:
                    return "https://community-au.vendor.example/s/article/What-is-ObvoLio-AU";
                case (byte)CountryCode.GB:
                    return "https://community-uk.vendor.example/s/article/What-is-ObvoLio-UK";
                case (byte)CountryCode.US:
                    return "https://community-us.vendor.example/s/article/What-Is-ObvoLio-US";
                case (byte)CountryCode.CA:
                    return "https://help-ca.vendor.example/s/article/What-is-ObvoLio-CA";
                case (byte)CountryCode.IE:
                    return "https://community-ie.vendor.example/s/article/What-is-ObvoLio-IE";
                case (byte)CountryCode.NZ:
                    return "https://help-nz.vendor.example/s/article/What-is-ObvoLio-NZ";
                default:
                    return "https://community-au.vendor.example/s/article/What-is-ObvoLio-AU";
            }
        }

        /// <summary>
        /// Casts the stored byte to CountryCode and uses its lower-cased name as a path segment, so
        /// GB gives "gb". A value with no enum member would give its number instead.
        /// </summary>
        private string GetTermsAndConditionsLink()
        {
            return $"https://terms.vendor.example/{((CountryCode)_leapPathService.CountryCode).ToString().ToLower()}/terms";
        }
    }
}

/*
 * Builds the correspondence tree for a matter: folder nodes that hold their documents and
 * subfolders, plus the documents that no folder lists, each labelled with its creator's staff
 * name. Folders and documents come either from the docs API or from two local XML files located
 * through the path service. The staff list is loaded first in both cases. Deleted documents are
 * dropped. SetDocumentNodesForFolders then walks the folder tree and moves each matched document
 * out of the shared list, and SetDocumentNodesForDocument adds whatever is left at top level. The
 * top level is sorted newest first.
 */
namespace ElriZa.Services
{
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Model;
    using ElriZa.Services.Contracts.Models;
    using ElriZa.Services.Utils;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml.Linq;
    using System.Threading.Tasks;

    public class MatterCorrespondenceService : IMatterCorrespondenceService
    {
        private readonly IDocsApiService _docsApiService;
        private readonly ILeapPathService _leapPathService;
        private readonly ISqliteStaffInfoListService _sqliteStaffInfoListService;
        /// <summary>
        /// Documents whose CreatedByAppId equals one of these IDs are marked IsObvoLio.
        /// </summary>
        private readonly string[] ObvoLioAppIds = new string[] { "<OBVOLIO_APP_ID_1>", "<OBVOLIO_APP_ID_2>" };

        public MatterCorrespondenceService(
            ILeapPathService leapPathService,
            IDocsApiService docsApiService,
            ISqliteStaffInfoListService sqliteStaffInfoListService)
        {
            _leapPathService = leapPathService;
            _docsApiService = docsApiService;
            _sqliteStaffInfoListService = sqliteStaffInfoListService;
        }

        public async Task<List<DocumentNode>> GetMatterCorrespondenceListAsync(
            string matterId,
            string token,
            bool useLocalResources = false)
        {
            // Staff are loaded before the source is chosen, so both paths resolve creator names
            // from the same list.
            List<StaffInfoListDTO>
                staff = await _sqliteStaffInfoListService.GetStaffInfoList();
            // The local path runs synchronously and does not use the token.
            if (useLocalResources)
                return GetMatterCorrespondenceFromLocalAsync(
                    matterId,
                    staff);

            return await GetMatterCorrespondenceFromServerAsync(
                matterId,
                staff,
                token);
        }

        private async Task<List<DocumentNode>> GetMatterCorrespondenceFromServerAsync(
            string matterId,
            List<StaffInfoListDTO> staff,
            string token)
        {
            // The two API calls run one after the other. If documents is null the result is empty,
            // even when folders exist.
            List<MatterFolderInfo> folders = await _docsApiService.GetMatterFolders(
                matterId,
                token);
            List<DocumentCorrespondenceInfo> documents = await _docsApiService.GetMatterDocuments(
                matterId,
                token);

            var documentNodes = new List<DocumentNode>();
            if (documents != null)
            {
                // ToList makes a separate list, which the folder pass shrinks as it places
                // documents. Only unfiled documents are left for the top-level pass.
                List<DocumentCorrespondenceInfo> documentList = documents.Where(x => !x.DeleteCode).ToList();

                // Folders must be processed before loose documents. In the other order, every
                // document would also appear at top level.
                SetDocumentNodesForFolders(
                    folders,
                    documentList,
                    documentNodes,
                    staff);
                SetDocumentNodesForDocument(
                    documentList,
                    documentNodes,
                    staff);

                // Folder nodes are dated one day ahead, so they sort before documents unless a
                // document is dated later than that.
                return documentNodes
                    .OrderByDescending(d => d.CreateDate)
                    .ToList();
            }

            return documentNodes;
        }

        private List<DocumentNode> GetMatterCorrespondenceFromLocalAsync(
            string matterId,
            List<StaffInfoListDTO> staff)
        {
            List<MatterFolderInfo> folders = GetFolderListFromXML(matterId);
            List<DocumentCorrespondenceInfo> documents =
                GetCorrespondenceListFromXML(matterId).Where(x => !x.DeleteCode).ToList();
            var documentNodes = new List<DocumentNode>();

            SetDocumentNodesForFolders(
                folders,
                documents,
                documentNodes,
                staff);
            SetDocumentNodesForDocument(
                documents,
                documentNodes,
                staff);

            return documentNodes
                .OrderByDescending(d => d.CreateDate)
                .ToList();
        }

        private List<MatterFolderInfo> GetFolderListFromXML(string matterid)
        {
            // The matter ID selects which file is loaded. A null element from the loader gives an
            // empty list further down.
            XElement folderListXML = XMLUtil.LoadXMLFile(_leapPathService.FolderListXmlPath(matterid));

            return GetFolderListFromXML(folderListXML);
        }

        private List<DocumentCorrespondenceInfo> GetCorrespondenceListFromXML(string matterid)
        {
            XElement docFolderListXML = XMLUtil.LoadXMLFile(_leapPathService.CorrespondenceListXmlPath(matterid));

            return GetCorrespondenceListFromXML(docFolderListXML);
        }

        private List<MatterFolderInfo> GetFolderListFromXML(XElement folderListXML)
        {
            var folders = new List<MatterFolderInfo>();
            if (folderListXML != null)
            {
                // Every child element of the root is read as a folder, whatever its name.
                folders = GetMatterFolderInfoList(folderListXML.Elements());
            }

            return folders;
        }

        private List<MatterFolderInfo> GetMatterFolderInfoList(IEnumerable<XElement> folders)
        {
            var folderList = new List<MatterFolderInfo>();
            foreach (XElement folder in folders)
            {
                var matterFolderInfo = new MatterFolderInfo();
                // Name and GUID attributes are required; if either is missing, reading Value
                // throws.
                matterFolderInfo.FolderName = folder.Attribute("Name").Value;
                matterFolderInfo.FolderId = folder.Attribute("GUID").Value;

                IEnumerable<XElement> docFileNamesXML = folder.Elements("Document");
                // Elements never returns null, so Documents is always set, possibly to an empty
                // list of GUIDs.
                if (docFileNamesXML != null)
                {
                    matterFolderInfo.Documents = docFileNamesXML.Select(d => d.Attribute("GUID").Value).ToList();
                }

                // Folders is left unset when there are no Folder children. Nested Folder elements
                // are read recursively to any depth.
                if (folder.Elements("Folder") != null && folder.Elements("Folder").Count() > 0)
                {
                    matterFolderInfo.Folders = GetMatterFolderInfoList(folder.Elements("Folder"));
                }

                folderList.Add(matterFolderInfo);
            }

            return folderList;
        }

        private List<DocumentCorrespondenceInfo> GetCorrespondenceListFromXML(XElement docListXML)
        {
            var ret = new List<DocumentCorrespondenceInfo>();

            if (docListXML != null)
            {
                // Only entries with DeleteCode "0" and a non-empty Type are kept, so every result
                // has DeleteCode false. Every element read through .Value must exist, except
                // UserId and CreatedByAppId, which give null when absent. Dates are parsed with
                // the current culture's rules.
                ret = docListXML.Elements().Where(a => a.Element("DeleteCode").Value == "0" &&
                                                       !string.IsNullOrEmpty(a.Element("Type").Value))
                    .Select(a => new DocumentCorrespondenceInfo()
                    {
                        CreateDate = DateTime.Parse(a.Element("Created").Value),
                        DeleteCode = a.Element("DeleteCode").Value == "0" ? false : true,
                        DocName = a.Element("Name").Value,
                        DocumentId = a.Element("RecordId").Value,
                        Ext = a.Element("Type").Value,
                        DocumentTypeId = string.IsNullOrEmpty(a.Element("DocumentTypeId").Value)
                            ? 0
                            : int.Parse(a.Element("DocumentTypeId")
                                .Value),
                        StaffInitials = a.Element("StaffInitials").Value,
                        UserId = a.Element("UserId")?.Value,
                        LastModified = DateTime.Parse(a.Element("LastModified").Value),
                        LatestVersion = a.Element("BaseVersion").Value,
                        CreatedByAppId = a.Element("CreatedByAppId")?.Value
                    }).ToList();
            }

            return ret;
        }

        private void SetDocumentNodesForFolders(
            IEnumerable<MatterFolderInfo> folders,
            IList<DocumentCorrespondenceInfo> documents,
            IList<DocumentNode> documentNodes,
            List<StaffInfoListDTO> staff,
            int level = 0)
        {
            // A null list ends the recursion, for example for a folder whose Folders was never
            // set.
            if (folders == null)
            {
                return;
            }

            foreach (MatterFolderInfo folder in folders)
            {
                var folderNode = new DocumentNode
                {
                    NodeId = folder.FolderId,
                    Name = folder.FolderName,
                    Level = level,
                    CreateDate = DateTime.Now.AddDays(1),
                    DocumentNodes = new List<DocumentNode>()
                };
                if (folder.Documents?.Count() > 0)
                {
                    foreach (string docId in folder.Documents)
                    {
                        // A document listed in two folders goes only to the first folder visited,
                        // because it is removed from documents once placed. For example, if
                        // folders A then B both list "d1", it appears in A only.
                        DocumentCorrespondenceInfo doc = documents.FirstOrDefault(x => x.DocumentId == docId);
                        if (doc != null)
                        {
                            DocumentNode docNode = CreateDocumentNode(
                                doc,
                                staff,
                                level + 1);
                            folderNode.DocumentNodes.Add(docNode);
                            documents.Remove(doc);
                        }
                    }

                    // Only this folder's own documents are sorted here. Subfolder nodes are
                    // appended afterwards by the recursive call, so they come after the documents.
                    folderNode.DocumentNodes = folderNode
                        .DocumentNodes
                        .OrderByDescending(d => d.CreateDate)
                        .ToList();
                }

                // Counts document IDs listed in the folder or any descendant, whether or not they
                // matched a remaining document, so a folder can be added with no child nodes.
                if (FolderHierarchyHasContent(folder))
                {
                    documentNodes.Add(folderNode);
                }

                int nextLevel = level + 1;
                // Subfolders are walked into this folder's node list at the next level, even when
                // this folder was not added.
                SetDocumentNodesForFolders(
                    folder.Folders,
                    documents,
                    folderNode.DocumentNodes,
                    staff,
                    nextLevel);
            }
        }

        private void SetDocumentNodesForDocument(
            IList<DocumentCorrespondenceInfo> documents,
            List<DocumentNode> documentNodes,
            List<StaffInfoListDTO> staff)
        {
            // No level is passed, so these nodes keep the default Level.
            foreach (DocumentCorrespondenceInfo doc in documents)
            {
                DocumentNode docNode = CreateDocumentNode(doc, staff);
                documentNodes.Add(docNode);
            }
        }

        private DocumentNode CreateDocumentNode(
            DocumentCorrespondenceInfo doc,
            List<StaffInfoListDTO> staff,
            int level = 0)
        {
            var docCreatedBy = doc.StaffInitials;
            var fullDocCreatedBy = string.Empty;
            // Uses CreateDate in local time, or OrderDate when CreateDate is null; OrderDate must
            // then have a value.
            var docCreatedOn = doc.CreateDate?.ToLocalTime() ?? doc.OrderDate.Value.ToLocalTime();

            if (staff != null && staff.Any())
            {
                // A non-blank UserId with no matching staff gives no match; OrderBy is not tried
                // in that case. For example, UserId empty and OrderBy "42" matches the staff entry
                // with StaffId "42".
                StaffInfoListDTO staffInfo = !string.IsNullOrWhiteSpace(doc.UserId)
                    ? staff.FirstOrDefault(s => s.StaffId == doc.UserId) // Try to find by UserId first
                    : staff.FirstOrDefault(s => s.StaffId == doc.OrderBy); // Fallback to OrderBy only if UserId is empty
                if (staffInfo != null)
                {
                    fullDocCreatedBy = staffInfo.Name;

                    // Fallback to staffInfo.Initials ONLY if doc.StaffInitials is null/empty
                    if (string.IsNullOrWhiteSpace(docCreatedBy))
                    {
                        docCreatedBy = staffInfo.Initials;
                    }
                }
            }

            // Fallback to docCreatedBy ONLY if fullDocCreatedBy is still empty
            if (string.IsNullOrWhiteSpace(fullDocCreatedBy))
            {
                // For example, with initials "AB" and no staff match, both StaffInitials and
                // CreatedBy become "AB".
                fullDocCreatedBy = docCreatedBy;
            }

            var docNode = new DocumentNode
            {
                NodeId = doc.DocumentId,
                Name = doc.DocName,
                Ext = doc.Ext,
                DocTypeId = doc.DocumentTypeId,
                StaffInitials = docCreatedBy,
                CreateDate = docCreatedOn,
                LatestVersionId = doc.LatestVersion,
                CreatedBy = fullDocCreatedBy,
                IsObvoLio = ObvoLioAppIds.Contains(doc.CreatedByAppId)
            };
            // Top-level documents keep the default Level, while documents inside a level-0 folder
            // get 1.
            if (level > 0)
            {
                docNode.Level = level;
            }

            return docNode;
        }


        /// <summary>
        /// True when the folder, or any folder below it, lists at least one document ID. A null
        /// folder gives false.
        /// </summary>
        private bool FolderHierarchyHasContent(MatterFolderInfo matterFolderInfo)
        {
            if (matterFolderInfo != null)
            {
                if (!(matterFolderInfo.Documents?.Count() > 0))
                {
                    return (matterFolderInfo.Folders?.Count > 0 && matterFolderInfo.Folders.Any(FolderHierarchyHasContent));
                }
                else
                {
                    return true;
                }
            }

            return false;
        }
    }
}

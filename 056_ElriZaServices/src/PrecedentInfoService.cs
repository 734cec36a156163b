/*
 * Builds folder and precedent views for a browsing tree from two sources: a content gateway for
 * precedents and folders, and a content service for matter types with per-state name aliases.
 * GetFolder looks an id up in the gateway first and falls back to the content service. When asked,
 * it walks ParentId links upward to fill the folder's ParentFolders list root first, ending at the
 * matter type chain. GetFolderChildren merges a matter type's schema precedents with gateway
 * children, then filters and sorts them. Private To... methods map source records into
 * PrecedentInfo, Folder and PrecedentVersionInfo, and the ApplyAlias overloads rename records in
 * place before mapping.
 */
using ElriZa.Services.Contracts;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class PrecedentInfoService : IPrecedentInfoService
    {
        /// <summary>
        /// Gateway source for precedent and folder records, their children and version info.
        /// </summary>
        public readonly IContentGatewayApiService _contentGatewayApiService;
        /// <summary>
        /// Content service source for matter type details, top-level matter types and the schema
        /// precedents under a matter type.
        /// </summary>
        public readonly IContentService _contentApiService;
        
        public PrecedentInfoService(IContentGatewayApiService contentGatewayApiService, IContentService contentApiService)
        {
            _contentGatewayApiService = contentGatewayApiService;
            _contentApiService = contentApiService;
        }
        
        public async Task<Folder> GetFolder(string accessToken, string id, bool includeParentFolders, string state, string matterTypeId)
        {
            return await GetFolder(accessToken, id, includeParentFolders, state);
        }

        /// <summary>
        /// Returns the folder for id; with includeParentFolders it also fills folder.ParentFolders
        /// by recursion. Matter type folders are skipped because ToFolder(MatterTypeInfo) has
        /// already built their chain from the ancestors list.
        /// </summary>
        public async Task<Folder> GetFolder(string accessToken, string id, bool includeParentFolders, string state)
        {
            var folder = await GetFolderInfo(accessToken, id, state);

            if (includeParentFolders && folder.Type != "MatterType")
            {
                // The folder's own list is passed as the accumulator, so entries are added to it
                // in place, root first, with the folder itself added last.
                await GetParentFolder(folder.ParentFolders, accessToken, folder, state);
            }

            return folder;
        }

        /// <summary>
        /// Resolves an id against the gateway first; a null there sends the lookup to the content
        /// service as a matter type. Only the matter type path applies the state alias to the name.
        /// </summary>
        private async Task<Folder> GetFolderInfo(string accessToken, string id, string state)
        {
            var cgPrecedentInfo = await _contentGatewayApiService.GetPrecedentInfo(accessToken, id);

            if (cgPrecedentInfo != null)
            {
                var precedentInfo = ToPrecedentInfo(cgPrecedentInfo);
                return ToFolder(precedentInfo);
            }

            var matterTypeInfo = await _contentApiService.GetMatterTypeInfo(accessToken, id);
            ApplyAlias(matterTypeInfo, state);
            return ToFolder(matterTypeInfo);
        }

        /// <summary>
        /// A null from the gateway becomes null through ToPrecedentVersionInfo.
        /// </summary>
        public async Task<PrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId)
        {
            var precedentVersionInfo = await _contentGatewayApiService.GetPrecedentVersionInfo(accessToken, precedentId, versionId);
            return ToPrecedentVersionInfo(precedentVersionInfo);
        }

        /// <summary>
        /// Unlike GetFolderInfo there is no fallback to the content service here, so a gateway null
        /// becomes null.
        /// </summary>
        public async Task<PrecedentInfo> GetPrecedentInfo(string accessToken, string id)
        {
            var cgPrecedentInfo = await _contentGatewayApiService.GetPrecedentInfo(accessToken, id);
            return ToPrecedentInfo(cgPrecedentInfo);
        }

        public async Task<PrecedentInfo[]> GetTopLevelMatterTypes(string accessToken, string state)
        {
            var matterTypeInfo = await _contentApiService.GetTopLevelMatterTypes(accessToken, state);

            return ToTopLevelMatterTypeItems(matterTypeInfo);
        }

        /// <summary>
        /// Every gateway record becomes Type "Folder", which GetFolder and GetFolderChildren use to
        /// tell it from a matter type. Its ParentId drives the upward walk in GetParentFolder.
        /// </summary>
        private Folder ToFolder(PrecedentInfo p)
        {

            var folder = new Folder()
            {
                Id = p.PrecedentId,
                Name = p.Name,
                Type = "Folder",
                ParentId = p.ParentId,
                MatterTypeId = p.MatterTypeId
            };

            return folder;
        }

        /// <summary>
        /// Builds a matter type folder whose ParentFolders chain is complete. Ancestors are taken
        /// as ordered root first, so the last one is the direct parent. Example: ancestors [R, S]
        /// and id T give ParentId S and ParentFolders R(parent ""), S(parent R), T(parent S).
        /// </summary>
        private Folder ToFolder(MatterTypeInfo matterTypeInfo)
        {
            var folder = new Folder();
            folder.Id = matterTypeInfo.Id;
            folder.Name = matterTypeInfo.Name;
            folder.Type = "MatterType";
            folder.ParentId = matterTypeInfo.Ancestors.Count > 0 ? matterTypeInfo.Ancestors.Last().Id : "";
            folder.MatterTypeId = "";

            var parentId = "";
            foreach (var a in matterTypeInfo.Ancestors)
            {
                var parentFolder = new Folder
                {
                    Id = a.Id,
                    Name = a.Name,
                    Type = "MatterType",
                    ParentId = parentId
                };
                folder.ParentFolders.Add(parentFolder);
                // Each entry's ParentId is the previous entry's Id, so the first entry gets "" and
                // the list reads as a chain.
                parentId = a.Id;
            }
            // The matter type closes its own chain, in the same way that GetParentFolder ends with
            // the starting folder.
            folder.ParentFolders.Add(new Folder
            {
                Id = matterTypeInfo.Id,
                Name = matterTypeInfo.Name,
                Type = "MatterType",
                ParentId = parentId
            });
            return folder;
        }

        /// <summary>
        /// While a folder has a parent that is not null and not "0", this loads the parent from the
        /// gateway and recurses first. Adding the current folder after the call returns gives
        /// root-first order. At the top precedent it inserts the matter type chain and re-parents
        /// that precedent onto the matter type. Example: C→B→A, where A has ParentId "0" and
        /// MatterTypeId M and M's ancestor is R, gives [R, M, A, B, C], with A's ParentId set to M.
        /// </summary>
        private async Task GetParentFolder(List<Folder> parentFolders, string accessToken, Folder folder, string state)
        {
            if (folder.ParentId != null && folder.ParentId != "0")
            {
                var precedentInfo = await GetPrecedentInfo(accessToken, folder.ParentId);
                await GetParentFolder(parentFolders, accessToken, ToFolder(precedentInfo), state);
            }
            else if (!string.IsNullOrEmpty(folder.MatterTypeId)) // await for MatterType
            {
                // The matter type list arrives root first without ParentIds, and this loop chains
                // them the same way ToFolder(MatterTypeInfo) does.
                var mattertTypeFolders = await GetMatterTypeFolders(accessToken, folder.MatterTypeId, state);
                var parentId = "";
                foreach (var f in mattertTypeFolders)
                {
                    var parentFolder = new Folder
                    {
                        Id = f.Id,
                        Name = f.Name,
                        Type = "MatterType",
                        ParentId = parentId
                    };
                    parentFolders.Add(parentFolder);
                    parentId = f.Id;
                }
                // Re-parents the top precedent onto the last entry, the matter type itself, so the
                // chain has no gap. When the starting folder is itself the top, its own ParentId
                // is changed.
                folder.ParentId = parentId;
            }
            // Runs at every level. When ParentId is null or "0" and MatterTypeId is empty, this
            // folder is the only entry that level adds.
            parentFolders.Add(new Folder
            {
                Id = folder.Id,
                Name = folder.Name,
                Type = folder.Type,
                ParentId = folder.ParentId,
                MatterTypeId = folder.MatterTypeId
            });
        }

        /// <summary>
        /// Returns the matter type's ancestors followed by the matter type itself, with no
        /// ParentIds; the caller links them. The alias renames only the matter type, not its
        /// ancestors.
        /// </summary>
        private async Task<List<Folder>> GetMatterTypeFolders(string accessToken, string matterTypeId, string state)
        {
            var mattertTypeFolders = new List<Folder>();

            // Get MatterType and ancestors list
            var matterTypeInfo = await _contentApiService.GetMatterTypeInfo(accessToken, matterTypeId);
            ApplyAlias(matterTypeInfo, state);
            var mattertTypeFolder = new Folder
            {
                Id = matterTypeInfo.Id,
                Name = matterTypeInfo.Name,
                Type = "MatterType"
            };

            foreach (var a in matterTypeInfo.Ancestors)
            {
                var parentFolder = new Folder
                {
                    Id = a.Id,
                    Name = a.Name,
                    Type = "MatterType"
                };
                mattertTypeFolders.Add(parentFolder);
            }
            mattertTypeFolders.Add(mattertTypeFolder);

            return mattertTypeFolders;
        }

        /// <summary>
        /// A null version record from the gateway maps to null.
        /// </summary>
        private PrecedentVersionInfo ToPrecedentVersionInfo(ContentGatewayPrecedentVersionInfo cgPrecedentVersionInfo)
        {
            if (cgPrecedentVersionInfo == null)
                return null;

            return new PrecedentVersionInfo()
            {
                PrecedentId = cgPrecedentVersionInfo.PrecedentId,
                Id = cgPrecedentVersionInfo.Id,
                Type = cgPrecedentVersionInfo.Type
            };
        }

        /// <summary>
        /// A non-null ShortcutId replaces PrecedentId, so a shortcut is listed under its own id,
        /// and IsShortcut marks such records.
        /// </summary>
        private PrecedentInfo ToPrecedentInfo(ContentGatewayPrecedentInfo cgPrecedentInfo)
        {
            if (cgPrecedentInfo == null)
                return null;

            return new PrecedentInfo()
            {
                PrecedentId = cgPrecedentInfo.ShortcutId ?? cgPrecedentInfo.PrecedentId,
                Name = cgPrecedentInfo.Name,
                Type = cgPrecedentInfo.Type,
                Code = cgPrecedentInfo.Code,
                MatterTypeId = cgPrecedentInfo.MatterTypeId,
                PrecedentType = cgPrecedentInfo.PrecedentType,
                ParentId = cgPrecedentInfo.ParentId,
                LatestDocVersion = cgPrecedentInfo.LatestDocVersion,
                SortOrder = cgPrecedentInfo.SortOrder,
                IsShortcut = !string.IsNullOrEmpty(cgPrecedentInfo.ShortcutId),
                Class = cgPrecedentInfo.Class
            };
        }

        /// <summary>
        /// Null or empty input gives null rather than an empty array. Only id, name and type are
        /// copied, and the result is sorted by name.
        /// </summary>
        private PrecedentInfo[] ToTopLevelMatterTypeItems(List<MatterTypeInfo> topLevelMatterTypesInfo)
        {
            if (topLevelMatterTypesInfo == null || topLevelMatterTypesInfo.Count == 0)
                return null;

            var precedentInfoList = new List<PrecedentInfo>();

            topLevelMatterTypesInfo.ForEach(info =>
            {
                precedentInfoList.Add(new PrecedentInfo
                {
                    PrecedentId = info.Id,
                    Name = info.Name,
                    Type = info.Type
                });
            });

            return precedentInfoList.OrderBy(a => a.Name).ToArray();
        }

        /// <summary>
        /// Applies the state alias to the schema record itself before copying, so the caller's
        /// record has its Name changed too. PrecedentType is set to "", while LatestDocVersion and
        /// Class stay unset.
        /// </summary>
        private PrecedentInfo ToPrecedentInfo(SchemaPrecedentInfo schemaPrecedentInfo, string state)
        {
            if (schemaPrecedentInfo == null)
                return null;

            ApplyAlias(schemaPrecedentInfo, state);
            return new PrecedentInfo()
            {
                PrecedentId = schemaPrecedentInfo.Id,
                Name = schemaPrecedentInfo.Name,
                Type = schemaPrecedentInfo.Type,
                Code = schemaPrecedentInfo.Code,
                MatterTypeId = schemaPrecedentInfo.MatterTypeId,
                PrecedentType =  "",
                ParentId = schemaPrecedentInfo.ParentId,
                SortOrder = schemaPrecedentInfo.SortOrder,
                IsShortcut = !string.IsNullOrEmpty(schemaPrecedentInfo.ShortcutId)
            };
        }

        private void ApplyAlias(SchemaPrecedentInfo schemaPrecedentInfo, string state)
        {
            var alias = GetAlias(schemaPrecedentInfo.States, state);

            if (!string.IsNullOrEmpty(alias))
            {
                schemaPrecedentInfo.Name = alias;
            }
        }

        private void ApplyAlias(MatterTypeInfo matterTypeInfo, string state)
        {
            var alias = GetAlias(matterTypeInfo.States, state);

            if (!string.IsNullOrEmpty(alias))
            {
                matterTypeInfo.Name = alias;
            }
        }

        /// <summary>
        /// Picks the first State entry whose Name equals state and whose Alias map has that same
        /// state as a key. An entry with a matching Name but without the key is passed over.
        /// Returns string.Empty when nothing matches, which the ApplyAlias overloads take to mean
        /// keep the current name.
        /// </summary>
        private string GetAlias(State[] aliasByState, string state)
        {
            string alias = string.Empty;

            if (aliasByState != null && aliasByState.Length > 0)
            {
                foreach(var st in aliasByState)
                {
                    if(st.Name == state)
                    {
                       if(st.Alias.ContainsKey(state))
                        {
                            alias = st.Alias[state];
                            break;
                        }
                    }
                }
            }

            return alias;
        }

        /// <summary>
        /// For a matter type, meaning any Type other than "Folder", schema precedents from the
        /// content service are added first, then the gateway's matter type children. A gateway
        /// folder gets only its gateway children. The merged list is sorted by SortOrder, then
        /// Name.
        /// </summary>
        public async Task<PrecedentInfo[]> GetFolderChildren(string accessToken, Folder folder, string state, bool clausePrecedentOnly)
        {
            var listPrecedentInfos = new List<PrecedentInfo>();
            ContentGatewayPrecedentInfo[] contentGatewayPrecedents = null;

            if (folder.Type != "Folder")
            {
                var matterTypeChildren = await _contentApiService.GetMatterTypeChildren(accessToken, folder.Id, state);
                var matterTypeChildrenPrecedents = matterTypeChildren.Precedents;

                foreach (var schemaPrecedentInfo in matterTypeChildrenPrecedents)
                {
                    // Keeps at most one schema precedent per MatterTypeId, the first one seen, and
                    // keeps every entry with no MatterTypeId. Example: MatterTypeIds M, M, null,
                    // null, N give M, null, null, N.
                    if (schemaPrecedentInfo.MatterTypeId == null || !listPrecedentInfos.Any(a => a.MatterTypeId == schemaPrecedentInfo.MatterTypeId))
                    {
                        listPrecedentInfos.Add(ToPrecedentInfo(schemaPrecedentInfo, state));
                    }
                }
            }

            if (folder.Type == "Folder")
            {
                contentGatewayPrecedents = await _contentGatewayApiService.GetPrecedentChildren(accessToken, folder.Id);
            }
            else
            {
                contentGatewayPrecedents = await _contentGatewayApiService.GetMatterTypeChildren(accessToken, folder.Id);
            }

            if (contentGatewayPrecedents != null && contentGatewayPrecedents.Length > 0)
            {
                foreach (var contentGatewayPrecedent in contentGatewayPrecedents)
                {
                    // Only gateway records whose DeleteCode is "0" are listed.
                    if (contentGatewayPrecedent.DeleteCode == "0")
                    {
                        // With clausePrecedentOnly, docx records are kept only when Class is
                        // "Clause", and records of any other type pass. Example: a docx of another
                        // class is dropped.
                        if (!clausePrecedentOnly || contentGatewayPrecedent.Type != "docx" || contentGatewayPrecedent.Class == "Clause") //Filtering by "Clause" class type for Smart Clause Picker.
                        {
                            listPrecedentInfos.Add(ToPrecedentInfo(contentGatewayPrecedent));
                        }
                    }
                }
            }
            // Ties on SortOrder are broken by Name, so schema and gateway records interleave
            // instead of staying grouped by source.
            return listPrecedentInfos.OrderBy(a => a.SortOrder)
                              .ThenBy(a => a.Name)
                              .ToArray();
        }
    }
}

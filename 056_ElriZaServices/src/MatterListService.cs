/*
 * Builds the list of matters a staff member may see, starting from local sqlite matters and adding
 * archived matters from the docs API when a token, a search query and includeArchived are all
 * given. GetMatterList first loads the additional-staff access map into a field, and only then
 * builds the list, because the per-matter access check reads that field. Each matter must pass an
 * access check and a delete-code check, is then mapped to a MatterInfo with a display file number
 * and staff initials, and is dropped if mapping fails. A last filter on archived state runs over
 * the mapped list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    public class MatterListService : IMatterListService
    {
        private readonly ILogger _logger;

        /// <summary>
        /// Holds the result of the latest GetMatterList call and is overwritten on each call.
        /// </summary>
        List<MatterInfo> _matterInfoList;

        /// <summary>
        /// Maps a matter id to the staff ids granted access beyond the role flags. It is reloaded
        /// at the start of each GetMatterList and read by IsStaffInAllowedAdditionalStaffIds, so it
        /// must be set before the list is built.
        /// </summary>
        Dictionary<string, List<string>> _allowedAdditionalStaffIdsByMatterId;

        private readonly IDocsApiService _docsApiService;
        private readonly ISqliteStaffInfoListService _sqliteStaffInfoListService;
        private readonly ISqliteMatterListService _sqliteMatterListService;
        private readonly ISqliteMatterAccessControlService _sqliteMatterAccessControlService;

        public MatterListService(
            IDocsApiService docsApiService,
            ISqliteStaffInfoListService sqliteStaffInfoListService,
            ISqliteMatterListService sqliteMatterListService,
            ISqliteMatterAccessControlService sqliteMatterAccessControlService)
        {
            _logger = LoggerFactory.Create<MatterListService>();
            _docsApiService = docsApiService;
            _sqliteStaffInfoListService = sqliteStaffInfoListService;
            _sqliteMatterListService = sqliteMatterListService;
            _sqliteMatterAccessControlService = sqliteMatterAccessControlService;
        }

        public async Task<List<MatterInfo>> GetMatterList(string staffId, string accessToken = "", string searchQuery = "", bool includeArchived = false)
        {
            // Fetch matter access control data from sqlite database
            _allowedAdditionalStaffIdsByMatterId = await _sqliteMatterAccessControlService.GetAllowedAdditionalStaffIdsByMatterId();

            _matterInfoList = await GetMatterInfoFromSqlite(staffId, accessToken, searchQuery, includeArchived);

            // Non-archived matters always pass, and an archived one passes only when
            // includeArchived is true.
            return _matterInfoList
                .Where(m => !m.IsArchived || m.IsArchived == includeArchived)
                .ToList();
        }

        /// <summary>
        /// GetMatterList leaves includeDeleted at its default of false, so matters with a non-zero
        /// DeleteCode are left out.
        /// </summary>
        private async Task<List<MatterInfo>> GetMatterInfoFromSqlite(string staffId, string accessToken, string searchQuery, bool includeArchived, bool includeDeleted = false)
        {
            var matters = await _sqliteMatterListService.GetMatterList();

            // Archived matters are fetched only with a non-blank token and includeArchived set.
            // GetArchivedMatters also returns null for a blank search query, and the null check
            // below handles that case.
            if (!string.IsNullOrWhiteSpace(accessToken) && includeArchived)
            {
                var archivedMatters = await GetArchivedMatters(searchQuery, accessToken);

                if (archivedMatters != null && archivedMatters.Any())
                {
                    // Appended archived matters go through the same access and mapping steps as
                    // local ones.
                    matters.AddRange(CreateFromArchivedMatters(archivedMatters));
                }
            }

            var matterInfoList = new List<MatterInfo>();

            if (matters != null && matters.Any())
            {
                // The staff list is loaded once per call and shared by every CreateMatterInfo call
                // for the initials lookup.
                var staff = await _sqliteStaffInfoListService.GetStaffInfoList();

                foreach (var matter in matters)
                {
                    if (HasAccessToMatter(staffId, matter) && ShouldIncludeMatter(matter, includeDeleted))
                    {
                        var matterInfo = CreateMatterInfo(matter, staff);

                        // A null result means mapping threw, so that matter is skipped and the
                        // rest of the list is still built.
                        if (matterInfo != null)
                        {
                            matterInfoList.Add(matterInfo);
                        }
                    }
                }
            }

            return matterInfoList;
        }

        private bool ShouldIncludeMatter(MatterListDTO matter, bool includeDeleted)
        {
            return matter.DeleteCode == 0 || includeDeleted;
        }

        private List<MatterListDTO> CreateFromArchivedMatters(List<GetMatterResponse> archivedMatters)
        {
            // IsArchived is forced to true and Accessible comes from the API's UserHasAccess, so
            // HasAccessToMatter relies on the API for these entries instead of the role flags.
            return archivedMatters.Select(archivedMatter => new MatterListDTO()
            {
                MatterId = archivedMatter.Id,
                Responsible = archivedMatter.Responsible,
                Acting = archivedMatter.Acting,
                Assisting = archivedMatter.Assisting,
                Credit = archivedMatter.Credit,
                CustomDescription = archivedMatter.CustomDescription,
                DescriptionFirst = archivedMatter.FirstDescription,
                DescriptionSecond = archivedMatter.SecondDescription,
                DescriptionLong = archivedMatter.FirstDescriptionLong,
                FileNumber = archivedMatter.FileNumber,
                Type = archivedMatter.Type,
                State = archivedMatter.State,
                Staff = archivedMatter.Staff,
                Status = archivedMatter.Status,

                IsArchived = true,
                Accessible = archivedMatter.UserHasAccess,
            }).ToList();
        }

        private MatterInfo CreateMatterInfo(MatterListDTO matter, List<StaffInfoListDTO> staff)
        {
            // Stays null if construction throws, which tells the caller to skip this matter.
            MatterInfo matterInfo = null; // Initialize to null

            try
            {
                matterInfo = new MatterInfo()
                {
                    FileNumber = GetFileNumber(matter.FileNumber),
                    CustomDescription = matter.CustomDescription,
                    DeleteCode = matter.DeleteCode,
                    IsArchived = matter.IsArchived,
                    FirstDescription = ReturnEmptyIfNull(matter.DescriptionFirst),
                    FirstLongDescription = ReturnEmptyIfNull(matter.DescriptionLong),
                    SecondDescription = ReturnEmptyIfNull(matter.DescriptionSecond),
                    MatterId = ReturnEmptyIfNull(matter.MatterId),
                    MatterState = matter.State,
                    MatterStatus = matter.Status,
                    MatterType = matter.Type,                    
                    StaffActing = matter.Acting,
                    StaffAssisting = matter.Assisting,
                    StaffResponsible = matter.Responsible,
                    StaffCredit = matter.Credit,
                    IsCurrent = IsCurrentMatter(matter.IsCurrent, matter.DeleteCode, matter.FileNumber),
                };

                string initials = string.Empty;

                if (staff != null && staff.Any())
                {
                    var staffMember = staff.FirstOrDefault(x => x.StaffId == matterInfo.StaffResponsible);

                    initials = _sqliteStaffInfoListService.GetStaffInitials(staffMember);
                }

                // Falls back to the matter's own Staff value when the staff list is null or empty
                // or the lookup gives blank initials.
                matterInfo.StaffInitials = !string.IsNullOrWhiteSpace(initials) ? initials : matter.Staff;
            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown. matterInfo is null if construction failed,
                // or partly filled if a later step failed.
                _logger.Error(ex);
            }

            return matterInfo;
        }

        private string GetFileNumber(string fileNumber)
        {
            // Maps sentinel codes to display text, e.g. "-1" becomes "Non Unique" and "-3" becomes
            // "TBA". Any other value, including null, passes through unchanged.
            return fileNumber switch
            {
                "-1" => "Non Unique",
                "-3" => "TBA",
                _ => fileNumber,
            };
        }

        private string ReturnEmptyIfNull(string val)
        {
            return val ?? string.Empty;
        }

        private bool IsCurrentMatter(bool isCurrent, int deleteCode, string fileNumber)
        {
            // Reads the raw file number, so a "-1" matter is never current even when isCurrent is
            // true. A non-zero deleteCode also gives false.
            return fileNumber != "-1" && deleteCode == 0 && isCurrent == true;
        }
        private bool HasAccessToMatter(string staffId, MatterListDTO matter)
        {
            // Archived matters use the API's Accessible flag. Local matters with ACL enabled go
            // through the role and additional-staff checks, and local matters without ACL pass for
            // every staff id.
            return matter.IsArchived ? matter.Accessible : matter.ACLEnabled ? CheckMatterSecurity(staffId, matter) : true;
        }

        private bool CheckMatterSecurity(string staffId, MatterListDTO matter)
        {
            // Either path grants access, e.g. staff S passes on matter M if S holds an enabled
            // role on M or if M's entry in the map lists S.
            return IsStaffAllowedOnMatterDTO(staffId, matter) || IsStaffInAllowedAdditionalStaffIds(staffId, matter.MatterId);
        }

        /// <summary>
        /// The staff member must hold at least one role whose access flag is enabled.
        /// </summary>
        private bool IsStaffAllowedOnMatterDTO(string staffId, MatterListDTO matter)
        {
            return (matter.ActingAccess && matter.Acting == staffId) || (matter.AssistingAccess && matter.Assisting == staffId) ||
                (matter.CreditAccess && matter.Credit == staffId) || (matter.ResponsibleAccess && matter.Responsible == staffId);

        }
        private bool IsStaffInAllowedAdditionalStaffIds(string staffId, string matterId)
        {
            // A matter missing from the map grants no extra access, and ContainsKey guards the
            // indexer.
            return _allowedAdditionalStaffIdsByMatterId.ContainsKey(matterId) &&
                _allowedAdditionalStaffIdsByMatterId[matterId].Contains(staffId);
        }

        private async Task<List<GetMatterResponse>> GetArchivedMatters(string searchQuery, string token)
        {
            // We dont care about archived matters if searchQuery is not provided
            if (string.IsNullOrWhiteSpace(searchQuery))
            {
                return null;
            }

            return await _docsApiService.GetArchivedMatters(searchQuery, token);
        }
    }
}

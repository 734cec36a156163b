using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;

namespace BrataNia.Client.Sync.Repositories
{
    /// <summary>
    /// Stores firm-wide reference data. Where notifyNordeDor exists it defaults to true, so pass
    /// false to save without notifying the desktop, for example during a bulk load.
    /// </summary>
    public interface ICommonLeapDataRepository : IRepository
    {
        void SaveSearchMenu(SearchMenu searchMenu);

        void SaveFieldTranslation(FieldTranslation fieldTranslation, bool notifyNordeDor = true);

        void SaveFirmInfo(FirmInfo firmInfo, bool notifyNordeDor = true);

        /// <summary>
        /// SaveUser, SaveBranch and the Search and Infotrack methods take no notify flag.
        /// </summary>
        void SaveUser(UserInfo user);

        void SaveSearchDefaultLocation(SearchDefaultLocation searchDefaultLocation);

        void SaveSearchMapping(SearchMapping searchMapping);

        void SaveInfotrackMapping(InfotrackMapping infotrackMapping);

        void SaveSearchTermsConditions(SearchTermsConditions searchTermsCond);

        void SaveCommentaryList(CommentaryList commentaryList, bool notifyNordeDor = true);

        void SaveBranchList(BranchList branchList, bool notifyNordeDor = true);

        void SaveBranch(BranchInfo branch);
        void SaveBLFLMapping(BLFLMapping branch, bool notifyNordeDor = true);
        /// <summary>
        /// These are read-back counterparts of SaveFirmInfo and SaveBranchList.
        /// </summary>
        FirmInfo FindFirmInfo();
        BranchList FindBranchInfoList();
    }
}

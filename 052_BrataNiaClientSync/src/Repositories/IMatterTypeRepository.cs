/*
 * Matter type reference data: categories, critical dates, matter types, providers and single
 * entries, most of them with an optional NordeDor notification that defaults to true.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IMatterTypeRepository : IRepository
    {
        void SaveMatterCategoryList(MatterCategoryList matterCategoryList, bool notifyNordeDor = true);
        void SaveCriticalDateList(CriticalDateList criticalDateList, bool notifyNordeDor = true);
        void SaveMatterTypeList(MatterTypeList matterTypeList, bool notifyNordeDor = true);
        /// <summary>
        /// SaveProviderList and Save take no notification flag.
        /// </summary>
        void SaveProviderList(ProviderList providerList);
        void Save(Model.MatterType matterType);
        void SaveOrUpdateMatterTypeListEntry(MatterTypeListEntry entry, bool notifyNordeDor = true);
    }
}

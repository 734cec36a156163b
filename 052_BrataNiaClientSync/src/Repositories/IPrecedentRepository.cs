/*
 * Precedent data: version snapshots, profiles and profile lists, precedents and word bill lists,
 * plus removal of profiles by string id.
 */
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IPrecedentRepository : IRepository
    {
        void SavePrecedentVersionSnapshot(Model.PrecedentVersionSnapshot precedentVersionSnapshot, bool notifyNordeDor = true);
        void SaveProfilePrecedentLists(List<Model.PrecedentList> precedentLists, bool notifyNordeDor = true);
        void SavePrecedentProfile(Model.PrecedentProfile precedentProfile, bool notifyNordeDor = true);
        /// <summary>
        /// Returns a list of strings built from the given ids, unlike
        /// RemovePrecedentProfilesFromList, which returns nothing.
        /// </summary>
        List<string> RemovePrecedentProfiles(List<string> precedentProfileIds);
        void SavePrecedent(Model.Precedent precedent);
        void SaveWordBillList(WordBillList wordBillList, bool notifyNordeDor = true);
        void RemovePrecedentProfilesFromList(List<string> precedentProfileIds);
    }
}

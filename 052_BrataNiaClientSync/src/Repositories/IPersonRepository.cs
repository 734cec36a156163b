/*
 * Person storage with a change queue that poisons by Guid, lookups by global id and by list entry,
 * and several ways to store person lists and their entries.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IPersonRepository : IRepository
    {
        void Save(Person person);
        Person GetFromChangeQueue();

        void RemoveFromChangeQueue(Person person);
        void MoveToPoisonQueue(Guid personId);
        void SavePersonList(Model.PersonList personList);
        void MergePersonList(Model.PersonList personList);
        void SavePersonListNoMap(Model.PersonList personList);
        void SavePersonListEntry(PersonListEntry entry);
        /// <summary>
        /// This is the only entry save here that names a change notification, unlike
        /// SavePersonListEntry and SavePersonListEntries.
        /// </summary>
        void SavePersonListEntryAndFireChangeNotification(PersonListEntry entry);
        PersonListEntry FindPersonListEntry(Guid personGuid);
        Person FindByGlobalId(Guid personId);
        void SavePersonListEntries(List<PersonListEntry> entries);
    }
}

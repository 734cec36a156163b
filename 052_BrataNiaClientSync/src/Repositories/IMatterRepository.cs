/*
 * Per-matter storage: saves matters and maintains each matter's document list of documents or
 * search orders, its task list and its super diary tasks. It also has a change queue where
 * poisoning goes by Guid, and lookups return a matter together with its cards.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Model;
using BrataNia.SuperDiary.Models;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IMatterRepository : IRepository
    {
        void Save(Matter matter, bool notifyNordeDor = true);

        void AddToDocList(Guid matterGuid, Document doc);
        /// <summary>
        /// Each AddToDocList overload has a twin that also fires a change notification.
        /// </summary>
        void AddToDocListAndFireChangeNotification(Guid matterGuid, Document doc);

        void AddToDocList(Guid matterGuid, SearchOrder searchOrder);
        void AddToDocListAndFireChangeNotification(Guid matterGuid, SearchOrder searchOrder);
        /// <summary>
        /// A single Guid removes either a search order or a document from the doc list.
        /// </summary>
        void RemoveFromDocList(Guid matterGuid, Guid searchOrDocGuid);

        MatterWithCards FindMatterWithCards(Guid matterGuid);

        void SaveTaskList(TaskList taskList);
        void AddToTaskList(Task task);
        void MoveTask(Task task);
        void RemoveFromTaskList(Task task);

        Matter GetFromChangeQueue();

        void RemoveFromChangeQueue(Matter matter);
        void MoveToPoisonQueue(Guid matterGuid);
        void SaveMatterDocFolder(MatterDocFolder docFolder);
        void ReplaceSuperDiaryTasks(Guid matterId, List<SuperDiaryTaskFull> superDiaryTasks);
        /// <summary>
        /// Declared with the same signature on IMatterListRepository.
        /// </summary>
        void UpdateMattersAcl(List<MatterAcl> matterAclList);
    }
}

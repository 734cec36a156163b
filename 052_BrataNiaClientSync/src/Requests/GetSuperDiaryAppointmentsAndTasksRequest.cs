/*
 * Request naming the matters whose SuperDiary data is wanted; MatterIds maps each item key to a
 * Guid lazily, on each enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrataNia.Client.Sync.Requests
{
    internal class GetSuperDiaryAppointmentsAndTasksRequest : Request
    {
        public IEnumerable<Guid> MatterIds => RequestItems.ItemKeyList.Select(i => i.GetId<Guid>());
    }
}

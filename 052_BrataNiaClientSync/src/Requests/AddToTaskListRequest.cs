/*
 * Two request types that turn their raw request items into Task and Appointment models; each
 * enumeration of a list builds new model objects from the items.
 */
using System.Collections.Generic;
using System.Linq;
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Requests
{
    class AddToTaskListRequest : Request
    {
        public IEnumerable<Task> TaskList => RequestItems.ItemList.Select(i => new Task(i));

        public AddToTaskListRequest() : base() { }
    }

    class AddToAppointmentListRequest : Request
    {
        public IEnumerable<Appointment> AppointmentList => RequestItems.ItemList.Select(i => new Appointment(i));

        public AddToAppointmentListRequest() : base() { }
    }
}

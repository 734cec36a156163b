/*
 * Stores appointments and drives their change queue: GetFromChangeQueue returns one pending
 * appointment, which the caller then removes from the queue or moves to a poison queue.
 * Appointments can also be saved one at a time, per matter from XML, or as a matter's whole set of
 * super diary appointments.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using BrataNia.Client.Sync.Model;
using BrataNia.SuperDiary.Models;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IAppointmentRepository : IRepository
    {
        Appointment GetFromChangeQueue();
        void RemoveFromChangeQueue(Appointment appointment);
        void MoveToPoisonQueue(Appointment appointment);
        void Save(Appointment appointment);
        void SaveMatterAppointments(Guid matterGuid, XElement appointmentsXml);
        void ReplaceSuperDiaryAppointments(Guid matterId, List<SuperDiaryAppointmentFull> superDiaryAppointments);
    }
}

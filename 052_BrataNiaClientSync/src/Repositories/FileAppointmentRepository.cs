/*
 * Stores appointments as XML files. Outgoing changes wait in the Send folder under the appointment
 * folder and are taken oldest first by creation time. Each matter's appointments live in one
 * <matterId>_AppointmentList.xml file in the matter folder. A caller takes the head of the queue
 * with GetFromChangeQueue and then either removes it or moves it to Send/Poison. Until one of
 * those runs, the file stays in Send, so the next GetFromChangeQueue returns the same appointment
 * again. Matter list files are read and written only through XmlFile.ExclusiveRead and
 * ExclusiveSave.
 */
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Model;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using BrataNia.SuperDiary.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    internal class FileAppointmentRepository : IAppointmentRepository
    {
        private readonly log4net.ILog _log;

        public FileAppointmentRepository()
        {
            _log = LogManager.GetLogger(nameof(FileAppointmentRepository));
        }

        /// <summary>
        /// Returns null when the Send folder is missing or holds no .xml files. The oldest file has
        /// its read-only flag cleared, because File.Delete throws on read-only files when the entry
        /// is later removed or poisoned.
        /// </summary>
        public Appointment GetFromChangeQueue()
        {
            if (!Directory.Exists(SendFolder())) { return null; }
            var directory = new DirectoryInfo(SendFolder());

            var appointmentFiles = directory.GetFiles("*.xml");
            if (appointmentFiles.Length.Equals(0)) { return null; }

            var sortedAppointmentFiles = appointmentFiles.OrderBy(f => f.CreationTime);
            if (!sortedAppointmentFiles.Any()) { return null; }

            var fileInfo = sortedAppointmentFiles.First();

            if (fileInfo.IsReadOnly) { fileInfo.IsReadOnly = false; }

            // LocalFileName records the source path, which the removal and poison methods depend
            // on. Malformed XML makes XElement.Load throw, and this method does not catch it.
            return new Appointment(XElement.Load(fileInfo.FullName)) { LocalFileName = fileInfo.FullName };
        }

        /// <summary>
        /// A blank LocalFileName throws InvalidOperationException. Otherwise the method makes a
        /// single delete attempt through FileHelper.
        /// </summary>
        public void RemoveFromChangeQueue(Appointment appointment)
        {
            if (string.IsNullOrWhiteSpace(appointment.LocalFileName))
            {
                throw new InvalidOperationException(string.Format("appointment {0} does not have a local file name", appointment.AppointmentId));
            }

            _log.Debug("delete appointment from send folder " + appointment.AppointmentId);
            FileHelper.TryDeleteOnce(appointment.LocalFileName);
        }

        /// <summary>
        /// Writes the appointment under the same file name into Send/Poison, creating that folder
        /// if needed, and then deletes the original. Any exception, including a missing file name,
        /// is only logged, so on failure the appointment can remain in Send.
        /// </summary>
        public void MoveToPoisonQueue(Appointment appointment)
        {
            try
            {
                var poisonFolder = GetPoisonFolderName();
                if (!Directory.Exists(poisonFolder))
                {
                    Directory.CreateDirectory(poisonFolder);
                }
                var appointmentFileName = Path.GetFileName(appointment.LocalFileName);
                if (string.IsNullOrWhiteSpace(appointmentFileName))
                {
                    throw new Exception("cannot figure out appointment's local file name");
                }
                var poisonFile = Path.Combine(poisonFolder, appointmentFileName);
                appointment.Save(poisonFile);
                FileHelper.TryDeleteOnce(appointment.LocalFileName);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }

        }

        /// <summary>
        /// The new list holds the given SuperDiary appointments first. After them come existing
        /// entries that have no SuperDiaryAppointmentId element and whose AppointmentId matches
        /// none of the given ones. Example: the file holds local A, SuperDiary-sourced B, and local
        /// C; passing [C', D] gives C', D, A. B is dropped and C is replaced.
        /// </summary>
        public void ReplaceSuperDiaryAppointments(Guid matterId, List<SuperDiaryAppointmentFull> superDiaryAppointments)
        {
            var appointmentXmls = superDiaryAppointments.Select(a => a.ToXml()).ToList();

            var matterAppointmentFileName = GetMatterAppointmentsFileName(matterId);
            if (File.Exists(matterAppointmentFileName))
            {
                var matterAppointmentsXElement = XmlFile.ExclusiveRead(matterAppointmentFileName);

                appointmentXmls.AddRange(XmlHelper
                                         .FindMany(matterAppointmentsXElement, "Appointment")
                                         .Where(a => a.Element("SuperDiaryAppointmentId") == null
                                                     && superDiaryAppointments.All(
                                                         sda => sda.AppointmentId != XmlHelper.Get<Guid>(a, "AppointmentId"))));
            }
            XmlFile.ExclusiveSave(new XElement("Appointments", appointmentXmls), matterAppointmentFileName);
        }

        public void Save(Appointment appointment)
        {
            // A missing file starts from an empty Appointments root.
            // MatterAppointmentList.AddOrUpdate merges the single appointment into the list before
            // the whole file is rewritten.
            var matterAppointmentFileName = GetMatterAppointmentsFileName(appointment.MatterId);
            var matterAppointmentsXElement = File.Exists(matterAppointmentFileName)
                                             ? XmlFile.ExclusiveRead(matterAppointmentFileName)
                                             : new XElement("Appointments");

            var matterAppointmentList = new MatterAppointmentList(matterAppointmentsXElement);
            matterAppointmentList.AddOrUpdate(appointment);
            XmlFile.ExclusiveSave(matterAppointmentList.ToXml(), matterAppointmentFileName);
        }

        public IRepository New()
        {
            return new FileAppointmentRepository();
        }

        private static string SendFolder()
        {
            return Path.Combine(ContextManager.CurrentContext.Storage.AppointmentFolder, "Send");
        }

        private static string GetPoisonFolderName()
        {
            return Path.Combine(SendFolder(), "Poison");
        }

        /// <summary>
        /// Creates the appointment folder and its Send subfolder when they do not exist.
        /// </summary>
        private static void EnsureDirectories()
        {
            var storageAppointmentFolder = ContextManager.CurrentContext.Storage.AppointmentFolder;
            var appointmentSendFolder = Path.Combine(storageAppointmentFolder, "Send");

            if (!Directory.Exists(storageAppointmentFolder)) Directory.CreateDirectory(storageAppointmentFolder);
            if (!Directory.Exists(appointmentSendFolder)) Directory.CreateDirectory(appointmentSendFolder);
        }

        /// <summary>
        /// Example: a matter Guid g maps to "&lt;g&gt;_AppointmentList.xml" inside the current
        /// context's matter folder.
        /// </summary>
        private string GetMatterAppointmentsFileName(Guid matterGuid)
        {
            var matterFolder = ContextManager.CurrentContext.Storage.MatterFolder;
            return Path.Combine(matterFolder, string.Format("{0}_AppointmentList.xml", matterGuid));
        }

        /// <summary>
        /// Overwrites the matter's list file with the given XML exactly as passed, without merging.
        /// </summary>
        public void SaveMatterAppointments(Guid matterGuid, XElement matterAppointmentsXml)
        {
            var matterAppointmentFileName = GetMatterAppointmentsFileName(matterGuid);

            XmlFile.ExclusiveSave(matterAppointmentsXml, matterAppointmentFileName);
        }
    }
}

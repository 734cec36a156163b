using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// A diary appointment of a matter, as the desktop program queues it and the server sends it:
    /// an Appointment element keyed by AppointmentId and filed under its MatterId.
    /// </summary>
    public class Appointment : UserData<Guid>
    {
        public Appointment(XElement appointmentXml) : base(appointmentXml)
        {
        }

        public Guid AppointmentId => XmlHelper.Get<Guid>(Data, "AppointmentId");

        public Guid MatterId => XmlHelper.Get<Guid>(Data, "MatterId");

        /// <summary>
        /// The queue file this appointment was read from; empty when it did not come from the queue.
        /// </summary>
        public string LocalFileName { get; set; }

        public override Guid GetKey()
        {
            return AppointmentId;
        }

        public XElement ToXml()
        {
            return Data;
        }

        public void Save(string fileName)
        {
            Data.Save(fileName);
        }
    }

    /// <summary>
    /// The Appointments file of one matter; AddOrUpdate keeps one entry per AppointmentId.
    /// </summary>
    public class MatterAppointmentList : BaseData<XElement>
    {
        public MatterAppointmentList(XElement appointmentsXml) : base(appointmentsXml)
        {
        }

        public MatterAppointmentList AddOrUpdate(Appointment appointment)
        {
            XmlHelper.Find(Data, $"Appointment[AppointmentId='{appointment.AppointmentId}']")?.Remove();
            appointment.Data.Attribute("Action")?.Remove();
            Data.Add(appointment.Data);
            return this;
        }

        public XElement ToXml()
        {
            return Data;
        }
    }
}

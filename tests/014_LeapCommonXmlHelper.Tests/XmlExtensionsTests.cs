using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using Leap.Common.XmlHelper;
using Xunit;

namespace Leap.Common.XmlHelper.Tests
{
    public enum Priority { Low, Normal, High }

    // Models written the way 006's SuperDiary models are: FromXml reads by XPath, ToXml writes the same names.
    public class Person : IXmlSerializable
    {
        public string Name { get; set; }
        public Guid? UserId { get; set; }
        public bool Sent { get; set; }
        public void FromXml(XElement xml)
        {
            Name = xml.Get<string>("Name");
            UserId = xml.GetOptional<Guid?>("UserId");
            Sent = xml.GetOptional<bool>("Sent");
        }
        public XElement ToXml(string rootName) =>
            new XElement(rootName, new XElement("Name", Name), new XElement("UserId", UserId), new XElement("Sent", Sent));
    }

    public class Flat { public int Id { get; set; } public string Title { get; set; } public DateTime? Due { get; set; } }

    public class XmlExtensionsTests
    {
        public XmlExtensionsTests() { Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture; }

        private const string Appointment = @"<Appointment>
  <AppointmentId>5d1f7a7e-3c1b-4c53-9a1e-0f1f2e3d4c5b</AppointmentId>
  <StartDate>2024-03-01T09:30:00</StartDate>
  <Importance></Importance>
  <Priority>High</Priority>
  <DeleteCode>0</DeleteCode>
  <Attendees>
    <Attendee><Name>Ann</Name><UserId>0b7c1d2e-0000-4000-8000-000000000001</UserId><Sent>true</Sent></Attendee>
    <Attendee><Name>Bob</Name><UserId></UserId></Attendee>
  </Attendees>
  <Organiser><Name>Cat</Name></Organiser>
  <CompletedDate>0000-00-00T00:00:00</CompletedDate>
</Appointment>";

        [Fact]
        public void ModelReadsTypedValuesAndChildObjectsByXPath()
        {
            var xml = XElement.Parse(Appointment);

            Assert.Equal(Guid.Parse("5d1f7a7e-3c1b-4c53-9a1e-0f1f2e3d4c5b"), xml.Get<Guid>("AppointmentId"));
            Assert.Equal(new DateTime(2024, 3, 1, 9, 30, 0), xml.Get<DateTime>("StartDate"));
            Assert.Equal(0, xml.GetOptional<int>("Importance"));
            Assert.Equal(15, xml.GetOptional<int?>("Reminder") ?? 15);
            Assert.Null(xml.GetOptional<DateTime?>("CompletedDate"));
            Assert.Equal(Priority.High, xml.GetEnumOptional<Priority>("Priority"));
            Assert.Equal(Priority.Low, xml.GetEnumOptional<Priority>("Missing"));
            var attendees = xml.FindMany("Attendees/Attendee").Select(a => a.ToObject<Person>()).ToList();
            Assert.Equal(new[] { "Ann", "Bob" }, attendees.Select(a => a.Name));
            Assert.True(attendees[0].Sent);
            Assert.Null(attendees[1].UserId);
            Assert.Equal("Cat", xml.Find("Organiser").ToObject<Person>().Name);
            Assert.Null(xml.Find("Online").ToObject<Person>());
        }

        [Fact]
        public void RequiredValues_ThrowWhenMissingEmptyUnconvertibleOrUnsupported()
        {
            var xml = XElement.Parse(Appointment);

            Assert.Throws<XmlException>(() => xml.Get<Guid>("MatterId"));
            Assert.Throws<XmlException>(() => xml.Get<int>("Importance"));
            var bad = Assert.Throws<Exception>(() => xml.Get<int>("Priority"));
            Assert.IsType<FormatException>(bad.InnerException);
            Assert.Throws<InvalidOperationException>(() => xml.Get<float>("DeleteCode"));
            Assert.Equal(0, xml.Get<int>("Missing", false));
            Assert.Throws<XmlException>(() => xml.GetEnum<Priority>("Missing"));
        }

        [Fact]
        public void Attributes_ReadRequiredAndOptional()
        {
            var xml = XElement.Parse("<List docId='9a0b1c2d-0000-4000-8000-00000000000a' count=''><Item id='3'/></List>");

            Assert.Equal(Guid.Parse("9a0b1c2d-0000-4000-8000-00000000000a"), xml.GetAttr<Guid>("docId"));
            Assert.Equal(3, xml.GetAttr<int>("Item", "id"));
            Assert.Equal(3, xml.GetAttrValueOptional<int>("Item/@id"));
            Assert.Equal(0, xml.GetAttrOptional<int>("count"));
            Assert.Null(xml.GetAttrValueOptional<string>("Other", "id"));
            Assert.Throws<XmlException>(() => xml.GetAttr<int>("count"));
            Assert.Throws<XmlException>(() => xml.FindAttr("Item", "name"));
        }

        [Fact]
        public void Writes_CreateUpdateAndRemoveElementsAndAttributes()
        {
            var xml = new XElement("Task");

            xml.AddOrUpdate("Subject", "first").AddOrUpdate("Subject", "second")
               .SetAttr("matterId", 42)
               .AddOrUpdateByXPath("People/Person[@id='7']/Name", "Ann")
               .AddOrUpdateByXPath("People/Person[@id='7']/Name", "Anne");
            xml.GetOrCreate("Notes").Value = "n";
            xml.AddOrReplace("Notes", new XElement("Notes", "replaced"));
            xml.Remove("Subject");

            Assert.Equal("42", (string)xml.Attribute("matterId"));
            Assert.Equal("Anne", xml.Get<string>("People/Person[@id='7']/Name"));
            Assert.Single(xml.FindMany("People/Person"));
            Assert.Equal("replaced", xml.Get<string>("Notes"));
            Assert.Null(xml.Find("Subject"));
            Assert.Throws<XmlException>(() => xml.Set("Missing", 1));
        }

        [Fact]
        public void WritesByXPath_UnderExistingStepsOfANestedElement()
        {
            var task = XElement.Parse("<Matter><Task><People><Person id='7'><Name>Ann</Name></Person></People></Task></Matter>").Element("Task");

            task.AddOrUpdateByXPath("People/Person[@id='7']/Phone", "555");

            Assert.Single(task.FindMany("People/Person"));
            Assert.Equal("555", task.Get<string>("People/Person[@id='7']/Phone"));
        }

        [Fact]
        public void Conversions_CopyToObjectAndToXmlElement()
        {
            var xml = XElement.Parse("<Flat><Id>5</Id><Due>2024-01-02T00:00:00</Due><Other>x</Other></Flat>");

            var flat = (Flat)xml.CopyToObject(new Flat { Title = "kept" });
            var element = xml.ToXmlElement();

            Assert.Equal(5, flat.Id);
            Assert.Equal("kept", flat.Title);
            Assert.Equal(new DateTime(2024, 1, 2), flat.Due);
            Assert.Equal("Flat", element.Name);
            Assert.Equal("5", element["Id"].InnerText);
        }
    }
}

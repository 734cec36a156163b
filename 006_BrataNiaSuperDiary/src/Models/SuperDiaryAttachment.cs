/*
 * Describes one file attached to a diary appointment, exchanged as JSON or as XML under an element
 * name the caller chooses. FilePath and Delete stay local: JSON excludes them and ToXml never
 * writes them, though FromXml reads both.
 */
using System;
using System.Xml.Linq;
using Leap.Common.XmlHelper;
using Newtonsoft.Json;

namespace BrataNia.SuperDiary.Models
{
    public class SuperDiaryAttachment : IXmlSerializable
    {
        [JsonProperty("id")]
        public Guid? Id { get; set; }
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("type")]
        public int Type { get; set; }
        [JsonProperty("format")]
        public int Format { get; set; }
        [JsonProperty("fileUrl")]
        public string FileUrl { get; set; }
        [JsonProperty("token")]
        public string Token { get; set; }
        [JsonIgnore]
        public string FilePath { get; set; }
        [JsonIgnore]
        public bool Delete { get; set; }
        /// <summary>
        /// Name and Type are read with Get; the rest use GetOptional, and Id stays nullable.
        /// </summary>
        public void FromXml(XElement xml)
        {
            Id = xml.GetOptional<Guid?>("Id");
            Name = xml.Get<string>("Name");
            Type = xml.Get<int>("Type");
            Format = xml.GetOptional<int>("Format");
            FileUrl = xml.GetOptional<string>("FileUrl");
            Token = xml.GetOptional<string>("Token");
            FilePath = xml.GetOptional<string>("FilePath");
            Delete = xml.GetOptional<bool>("Delete");
        }

        /// <summary>
        /// A null Id, FileUrl or Token still produces its element, left empty, because XElement
        /// ignores null content.
        /// </summary>
        public XElement ToXml(string rootName = "Attachment")
        {
            return new XElement(rootName,
               new XElement("Id", Id),
               new XElement("Name", Name),
               new XElement("Type", Type),
               new XElement("Format", Format),
               new XElement("FileUrl", FileUrl),
               new XElement("Token", Token));
        }
    }
}

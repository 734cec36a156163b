/*
 * Defines sync contracts. An abstract version list entry holds a key, version, entry XML and
 * origin ids, and five subclasses expose that shared Key as a typed property. Message records one
 * change sent by an instance, with its XML, file reference and creation time.
 */
using System;
using System.Runtime.Serialization;
using Leap.SyncMessage.Common.Models;

namespace BrataNia.Contracts.DataContracts
{
    /// <summary>
    /// KnownType lists each subclass so the serializer can read and write them through a
    /// VersionListEntry reference. A new subclass must be added here or it fails to serialize
    /// polymorphically.
    /// </summary>
    [DataContract]
    [KnownType(typeof(MatterVersionListEntry))]
    [KnownType(typeof(CardVersionListEntry))]
    [KnownType(typeof(PersonVersionListEntry))]
    [KnownType(typeof(DocumentVersionListEntry))]
    [KnownType(typeof(PrecedentVersionListEntry))]
    public abstract class VersionListEntry
    {
        /// <summary>
        /// guid or int id
        /// </summary>
        [DataMember(IsRequired = true)]
        public Object Key { get; set; }
        
        [DataMember(IsRequired = true)]
        public long Version { get; set; }
        
        [DataMember(IsRequired = true)]
        public string EntryXml { get; set; }

        [DataMember]
        public long EntryId { get; set; }

        /// <summary>
        /// InstanceId who inserted the message.
        /// </summary>
        [DataMember]
        public Guid InstanceId { get; set; }

        [DataMember]
        public Guid FirmId { get; set; }
    }

    [DataContract]
    public class MatterVersionListEntry : VersionListEntry
    {
        /// <summary>
        /// Both Key and MatterGuid are data members, so the value is written twice. On reading,
        /// base members are set first and this property then overwrites Key.
        /// </summary>
        [DataMember(IsRequired = true)]
        public Guid MatterGuid
        {
            // Unboxes Key. A null Key throws NullReferenceException, and a Key holding another
            // type, such as an int, throws InvalidCastException.
            get { return (Guid) Key; }
            set { Key = value; }
        }
    }

    [DataContract]
    public class CardVersionListEntry : VersionListEntry
    {
        [DataMember(IsRequired = true)]
        public Guid CardGuid
        {
            get { return (Guid)Key; }
            set { Key = value; }
        }
    }

    [DataContract]
    public class PersonVersionListEntry : VersionListEntry
    {
        [DataMember(IsRequired = true)]
        public Guid PersonGuid
        {
            get { return (Guid) Key; }
            set { Key = value; }
        }
    }

    [DataContract]
    public class DocumentVersionListEntry : VersionListEntry
    {
        [DataMember(IsRequired = true)]
        public Guid DocumentGuid
        {
            get { return (Guid) Key; }
            set { Key = value; }
        }
    }

    [DataContract]
    public class PrecedentVersionListEntry : VersionListEntry
    {
        [DataMember(IsRequired = true)]
        public int PrecedentId
        {
            // Unboxes to int, so a Key holding a long or a Guid throws InvalidCastException;
            // setting stores a boxed int.
            get { return (int) Key; }
            set { Key = value; }
        }
    }

    /// <summary>
    /// Describes one change message sent by an instance.
    /// </summary>
    [DataContract]
    public class Message
    {
        [DataMember(IsRequired = true)]
        public MessageType MessageType { get; set; }
        
        [DataMember(IsRequired = true)]
        public Guid MessageId { get; set; }
        
        [DataMember(IsRequired = true)]
        public Guid FirmId { get; set; }
        
        /// <summary>
        /// who sent the message.
        /// </summary>
        [DataMember(IsRequired = true)]
        public Guid InstanceId { get; set; }

        /// <summary>
        /// Id of changed record
        /// </summary>
        [DataMember(IsRequired = true)]
        public Guid? RecordId { get; set; }

        [DataMember(IsRequired = true)]
        public string MessageXml { get; set; }

        [DataMember(IsRequired = true)]
        public string MessageFile { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember(IsRequired = true)]
        public DateTime CreateDate { get; set; }
    }
}

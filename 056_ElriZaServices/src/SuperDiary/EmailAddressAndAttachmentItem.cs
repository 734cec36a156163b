/*
 * Plain data models for people and files: EmailAddress describes an attendee, assignee, owner or
 * organizer, and AttachmentItem describes a file reference. The request models in the SuperDiary
 * namespace use both, and the two classes hold no shared state.
 */
using ElriZa.Services.Logging;
using ElriZa.Services.SuperDiary;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using ElriZa.Services.Utils;
using System.ComponentModel.DataAnnotations;


namespace ElriZa.Services.SuperDiary
{
    /// <summary>
    /// EmailAddress serves as its own IEqualityComparer, so two instances count as duplicates when
    /// their Address strings match exactly (case-sensitive, ordinal), however Name, StaffId or
    /// Initials differ.
    /// </summary>
    public class EmailAddress : IEqualityComparer<EmailAddress>
    {
        public string Address { get; set; }
        public string Name { get; set; }

        public bool Equals(EmailAddress x, EmailAddress y)
        {
            return x.Address == y.Address;
        }

        public int GetHashCode(EmailAddress obj)
        {
            // Hashes only Address, which keeps it consistent with Equals. A null Address or null
            // argument throws here.
            return obj.Address.GetHashCode();
        }

        private bool? _sent;
        /// <summary>
        /// An unset or null-assigned value reads back as true, so only an explicit false is ever
        /// observed as false.
        /// </summary>
        public bool? Sent { get => _sent == null ? true : _sent; set => _sent = value; }
        public string StaffId { get; set; } = string.Empty;
        public string Initials { get; set; } = string.Empty;
    }

    public class AttachmentItem
    {
        [Required]
        public string Id { get; set; }
        [Required]
        public string Name { get; set; }
        public AttachmentType Type { get; set; }
        public AttachmentFormat Format { get; set; }
        public string FileUrl { get; set; }
        public string Token { get; set; }
    }

}

using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    /// <summary>
    /// Full custom XML parts update request; it implements ICustomXmlFields so the parser can read
    /// all six XML strings through one interface.
    /// </summary>
    public class UpdateCustomXmlPartsRequest : ICustomXmlFields
    {
        /// <summary>
        /// Gets or sets the matter identifier.
        /// </summary>
        /// <value>
        /// The matter identifier.
        /// </value>
        public string MatterId { get; set; }
        
        /// <summary>
        /// Gets or sets the card identifier.
        /// </summary>
        /// <value>
        /// The card identifier.
        /// </value>
        public string CardId { get; set; }

        /// <summary>
        /// Gets or sets the default table identifier.
        /// </summary>
        /// <value>
        /// The default table identifier.
        /// </value>
        public string DefaultTableId { get; set; }

        /// <summary>
        /// Gets or sets the default table order.
        /// </summary>
        /// <value>
        /// The default table order.
        /// </value>
        public string DefaultTableOrder { get; set; }

        /// <summary>
        /// Gets or sets the default person instance.
        /// </summary>
        /// <value>
        /// The default person instance.
        /// </value>
        public string DefaultPersonInstance { get; set; }

        /// <summary>
        /// Gets or sets the parameters.
        /// </summary>
        /// <value>
        /// The parameters.
        /// </value>
        public JObject Parameters { get; set; }

        /// <summary>
        /// Gets or sets the leap fields XML.
        /// </summary>
        /// <value>
        /// The leap fields XML.
        /// </value>
        public string AlbeRelsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap table fields XML.
        /// </summary>
        /// <value>
        /// The leap table fields XML.
        /// </value>
        public string LeapTableFieldsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap ask XML.
        /// </summary>
        /// <value>
        /// The leap ask XML.
        /// </value>
        public string LeapAsksXml { get; set; }

        /// <summary>
        /// Gets or sets the leap function XML.
        /// </summary>
        /// <value>
        /// The leap function XML.
        /// </value>
        public string LeapFunctionsXml { get; set; }

        /// <summary>
        /// Gets or sets the leap conditional fields XML.
        /// </summary>
        /// <value>
        /// The leap conditional fields XML.
        /// </value>
        public string LeapConditionalFieldsXml { get; set; }

        /// <summary>
        /// Gets or sets the Base 64 encoded template data XML.
        /// </summary>
        /// <value>
        /// The leap template data XML.
        /// </value>
        public string LeapTemplateDataXml { get; set; }
        
        /// <summary>
        /// Gets or sets the leap bookmark fields XML.
        /// </summary>
        /// <value>
        /// The leap bookmark fields XML.
        /// </value>
        public string LeapBookmarkFieldsXml { get; set; }

        /// <summary>
        /// Gets or sets the document identifier.
        /// </summary>
        /// <value>
        /// The document identifier.
        /// </value>
        public string DocumentId { get; set; }

        /// <summary>
        /// Gets or sets the document number.
        /// </summary>
        /// <value>
        /// The document number.
        /// </value>
        public string DocumentNumber { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [add document].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [add document]; otherwise, <c>false</c>.
        /// </value>
        public bool AddDocument { get; set; }
        
        /// <summary>
        /// Gets or sets the session identifier.
        /// </summary>
        /// <value>
        /// The session identifier.
        /// </value>
        public string SessionId { get; set; }

        /// <summary>
        /// Gets or sets the matter json.
        /// </summary>
        /// <value>
        /// The matter json.
        /// </value>
        public string MatterJson { get; set; }

        /// <summary>
        /// Gets or sets the firm json.
        /// </summary>
        /// <value>
        /// The firm json.
        /// </value>
        public string FirmJson { get; set; }
        
        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        public bool IsNew { get; set; }
        
        /// <summary>
        /// Gets or sets a value to be used as the creation date of a document being built
        /// </summary>
        public DateTime DocumentCreationDate { get; set; }

        /// <summary>
        /// Gets or Sets a list of fields that have been changed since last querying the server
        /// </summary>
        public List<string> ChangedFields { get; set; }
    }
}

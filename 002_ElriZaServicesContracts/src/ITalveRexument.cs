/*
 * Describes an open document session in two layers. IRenmeNiaDocumentInfo holds the firm, matter,
 * table, precedent, version and region identifiers, plus methods that return the session context
 * and the action. ITalveRexumentInfo extends it with the Word Document, currency, locking,
 * conditional-field, callback and precedent-usage state. Most members are settable, but
 * WordDocument and Token are getters only, so only an implementation can supply them.
 */
using ValbeLio.Api.Model;
using Microsoft.Office.Interop.Word;
using System;
using System.Xml.Linq;

namespace ElriZa.Services.Contracts
{
    public interface ITalveRexumentInfo : IRenmeNiaDocumentInfo
    {
        Document WordDocument { get; }

        string CurrencyCode { get; set; }

        string CardId { get; set; }

        string OriginatingPrecedentId { get; set; }

        /// <summary>
        /// Callback that receives an AutomationActions value; because SaveASAndClose and
        /// SaveToMatter alias other members, a handler sees them as CloseDocument and
        /// SaveDocumentVersion.
        /// </summary>
        Action<AutomationActions> AutomationActionHandler { get; set; }

        string UserId { get; set; }

        bool LeapLockedDocument { get; set; }

        string LEAPProtectPassword { get; set; }

        ObjectListDictionary IfFields { get; set; }

        IConditionalFieldViewManager ConditionalFieldViewManager { get; set; }

        /// <summary>
        /// codeUnique contains the full code including name of document
        /// </summary>
        string CodeUnique { get; set; }

        /// <summary>
        /// Name of the document
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// The folder id to save the document info
        /// </summary>
        string FolderId { get; set; }
        XElement CallBack { get; set; }

        bool IsRenraRiaDocument { get; set; }

        string InvoiceId { get; set; }

        bool UseRenraRiaServices { get; set; }
        string WordStyleId { get; set; }

        string UsedByPrecedentId { get; set; }

        string UsedByPrecedentName { get; set; }

        string PrecedentClass { get; set; }

        string TOTP { get; set; }
    }

    public interface IRenmeNiaDocumentInfo
    {
        string FirmId { get; set; }

        string MatterId { get; set; }

        /// <summary>
        /// Token has only a getter, unlike the other identifiers in this interface.
        /// </summary>
        string Token { get; }

        string SessionId { get; set; }

        string DefaultTableId { get; set; }

        string DefaultTableOrder { get; set; }

        string DefaultPersonInstance { get; set; }

        string Region { get; set; }

        string UserServer { get; set; }

        bool IsPrecedent { get; set; }

        string MatterTypeId { get; set; }

        string State { get; set; }

        string DocumentId { get; set; }

        /// <summary>
        /// A non-nullable DateTime, so an unset value reads as default(DateTime) rather than null.
        /// </summary>
        DateTime DocumentCreationDate { get; set; }

        string PrecedentId { get; set; }

        string DocumentVersionId { get; set; }

        string Origin { get; set; }

        IContext GetSessionContext();

        string GetAction();
    }
}

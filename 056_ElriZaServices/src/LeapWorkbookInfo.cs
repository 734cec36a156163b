using System;
using ValbeLio.Api.Model;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;

namespace ElriZa.Services
{
    /// <summary>
    /// Environment information associated with a workbook.
    /// </summary>
    public class LeapWorkbookInfo : ILeapWorkbookInfo, IRenmeNiaDocumentInfo
    {
        /// <summary>
        /// Taken from the service locator in the constructor, so Token always reflects the current
        /// login and never a value captured earlier.
        /// </summary>
        private readonly ITokenService _tokenService;

        /// <summary>
        /// The id of the matter file.
        /// </summary>
        public string MatterId { get; set; }

        /// <summary>
        /// The Firm ID
        /// </summary>
        public string FirmId { get; set; }

        /// <summary>
        /// The token.
        /// </summary>
        public string Token => _tokenService.CurrentToken?.AuthToken;

        /// <summary>
        /// Contains the information required by the microservices in order to interact with the Excel Workbook.
        /// </summary>
        public object Workbook { get; set; }

        /// <summary>
        /// A unique GUID for this environment session
        /// E.g. 9fa28a22-1d9e-452c-b352-67e9f4d8d570
        /// </summary>
        public string InternalGuid { get; set; }

        /// <summary>
        /// A guid that can store the session id for the web api 
        /// </summary>
        public string SessionId { get; set; }

        /// <summary>
        /// The id of the table containing the person being edited (Guid)
        /// </summary>
        public string DefaultTableId { get; set; }

        /// <summary>
        /// the order number of the person being edited in any list of people.
        /// </summary>
        public string DefaultTableOrder { get; set; }

        /// <summary>
        /// The Person edited in the Matter which is not applicable for templates.
        /// Has same value as DefaultFileInstance.
        /// </summary>
        public string DefaultPersonInstance { get; set; }

        /// <summary>
        /// Region Related
        /// </summary>
        public string Region { get; set; }

        /// <summary>
        /// The user server
        /// </summary>
        public string UserServer { get; set; }

        /// <summary>
        /// True if the current doc is a precedent, false if template or unknown
        /// </summary>
        public bool IsPrecedent { get; set; }

        /// <summary>
        /// MatterType for the current doc, else unknown or empty.
        /// </summary>
        public string MatterTypeId { get; set; }

        /// <summary>
        /// state of the doc, for now this is Client/Firm, maybe more in the future.
        /// </summary>
        public string State { get; set; }

        /// <summary>
        /// Current documentId for Template or Precedent
        /// </summary>
        public string DocumentId { get; set; }

        /// <summary>
        /// time of document creation (so precedent has a valid time, not just 1970)
        /// </summary>
        public DateTime DocumentCreationDate { get; set; }

        /// <summary>
        /// Current Precedent Id (e.g 060c3d99-7124-4e69-b0bd-4e3ccbd9f15a) for inserted precedent
        /// </summary>
        public string PrecedentId { get; set; }

        /// <summary>
        /// Version Id of the Stored Precedent template
        /// </summary>
        public string DocumentVersionId { get; set; }


        /// <summary>
        /// The origin of the document open, Explorer, New, Task, or Process.
        /// </summary>
        public string Origin { get; set; }

        /// <summary>
        /// Create a Context associated with the current session.
        /// </summary>
        public IContext GetSessionContext()
        {
            // The table id, order and person instance make up the default record that the session
            // context points at.
            return SessionContextUtil.GetSessionContext(SessionId, DefaultTableId, DefaultTableOrder, DefaultPersonInstance);
        }

        /// <summary>
        /// Precedent takes priority over Origin, so a precedent opened from "New" still gives
        /// "new_custom_precedent". The Origin match is case-sensitive, and every origin other than
        /// "New" falls to "edit".
        /// </summary>
        public string GetAction()
        {
            if (IsPrecedent) return "new_custom_precedent";
            if (Origin == "New") return "new";
            return "edit";
        }

        /// <summary>
        /// Needs the service locator to be configured before construction. A container that is not
        /// ready makes this constructor fail.
        /// </summary>
        public LeapWorkbookInfo()
        {
            _tokenService = ServiceLocator.Resolve<ITokenService>();
        }
    }
}

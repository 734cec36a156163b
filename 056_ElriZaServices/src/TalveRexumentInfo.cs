/*
 * Holds the state of one open document: its matter, default table context, precedent details,
 * session ids and the Word document object. Most members are plain settable properties. Token is
 * read live from the token service, which the constructor resolves from the service locator.
 * GetAction and GetSessionContext derive values from the current properties each time they are
 * called.
 */
using ElriZa.LeapEventsService;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using System.Xml.Linq;
using System;
using ValbeLio.Api.Model;
using ElriZa.Services.Extensions;

namespace ElriZa.Services;

public class TalveRexumentInfo : IRenmeNiaDocumentInfo, ILeapEventDocumentInfo, ElriZa.Services.Contracts.ITalveRexumentInfo, IWordDocumentProvider
{
    private const string DEFAULT_FILE_ID_CLIENT = "3;1";

    private readonly ITokenService _tokenService;

    public string MatterId { get; set; }

    public string DefaultTableId { get; set; }

    public string DefaultTableOrder { get; set; }

    public string DefaultPersonInstance { get; set; }

    public string FirmId { get; set; }
    /// <summary>
    /// This is read on every access and is not stored, so it follows the token service's current
    /// token and is null when there is none.
    /// </summary>
    public string Token => _tokenService.CurrentToken?.AuthToken;
    public bool IsPrecedent { get; set; }

    public string Origin { get; set; }

    public Microsoft.Office.Interop.Word.Document WordDocument { get; set; }

    public string Region { get; set; }

    public string CurrencyCode { get; set; }

    public string UserServer { get; set; }

    public string DocumentId { get; set; }

    public string SessionId { get; set; }

    public string MatterCardId { get; set; }

    /// <summary>
    /// The checks run in order, so a precedent always yields "new_custom_precedent" even when
    /// Origin is "New". Origin is matched exactly and case-sensitively, so any other value,
    /// including null, gives "edit".
    /// </summary>
    public string GetAction()
    {
        if (IsPrecedent)
        {
            return "new_custom_precedent";
        }
        else if (Origin == "New")
        {
            return "new";
        }
        else
        {
            return "edit";
        }
    }

    public IContext GetSessionContext()
    {
        // Uses the property values at the moment of the call, so changes made later are not
        // reflected in a context that was already built.
        return SessionContextUtil.GetSessionContext(SessionId, DefaultTableId, DefaultTableOrder, DefaultPersonInstance);
    }

    public string InternalGuid { get; set; }

    public string CardId { get; set; }

    public string PrecedentId { get; set; }

    public string OriginatingPrecedentId { get; set; }

    public string MatterTypeId { get; set; }

    public string State { get; set; }

    public bool LeapLockedDocument { get; set; }

    public string LEAPProtectPassword { get; set; }
    public Action<AutomationActions> AutomationActionHandler { get; set; }

    public string UserId { get; set; }

    public ObjectListDictionary IfFields { get; set; }
    public IConditionalFieldViewManager ConditionalFieldViewManager { get; set; }

    public string CodeUnique { get; set; }

    public string Name { get; set; }

    public string FolderId { get; set; }

    public XElement CallBack { get; set; }

    public bool IsRenraRiaDocument { get; set; }

    public bool UseRenraRiaServices { get; set; }

    public string InvoiceId { get; set; }

    public string WordStyleId { get; set; }

    public DateTime DocumentCreationDate { get; set; }

    public string UsedByPrecedentId { get; set; }

    public string UsedByPrecedentName { get; set; }

    public string PrecedentClass { get; set; }

    public string DocumentVersionId { get; set; }

    public string TOTP { get; set; }

    /// <summary>
    /// The token service comes from the service locator rather than a parameter, so the locator
    /// must be configured before any instance is created.
    /// </summary>
    public TalveRexumentInfo()
    {
        this._tokenService = ServiceLocator.Resolve<ITokenService>();
    }

}

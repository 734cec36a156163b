/*
 * Tracks how a firm uses each precedent and decides when to prompt the user about a newer version.
 * Usage records are read and created through an API service taken from the service locator. Those
 * calls log any failure and swallow it, returning an empty dictionary or null. A prompt is raised
 * by sending a request through the mediator. A separate parser turns an XML response into a
 * PrecedentUsageResponse, and two overloads decide whether to prompt, one from a stored record's
 * versions, last choice and update date, the other from a choice just made.
 */
using ElriZa.Services.Communication;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using MediatR;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
  public class PrecedentUsageService : IPrecedentUsageService
  {
    private readonly ILogger _logger;
    private readonly IPrecedentUsageApiService _precedentUsageApiService;
    private readonly IMediator _mediator;

    /// <summary>
    /// Only the mediator is supplied by the caller; the logger and API service come from static
    /// lookups.
    /// </summary>
    public PrecedentUsageService(IMediator mediator)
    {
      _logger = LoggerFactory.Create<PrecedentUsageService>();
      _precedentUsageApiService = ServiceLocator.Resolve<IPrecedentUsageApiService>();
      _mediator = mediator;
    }

    /// <summary>
    /// Packs the three identifiers into a PrecedentUsageRequest and returns whatever string the
    /// mediator's handler for it produces.
    /// </summary>
    public async Task<string> ShowPrecedentUsageWindow(string internalGUID, string precedentId, string precedentType)
    {
      var request = new PrecedentUsageRequest()
      {
        InternalGUID = internalGUID,
        PrecedentId = precedentId,
        PrecedentType = precedentType
      };

      return await _mediator.Send(request);
    }

    public async Task<Dictionary<string, PrecedentUsage>> GetPrecedentUsageList(string accessToken, string firmId)
    {
      Dictionary<string, PrecedentUsage> precedentUsageDict = new Dictionary<string, PrecedentUsage>();

      // If the API call or ToDictionary throws, for example on two records with the same
      // PrecedentId, the error is logged and the empty dictionary above is returned, so a failure
      // looks like a firm with no usage.
      try
      {
        var result = await _precedentUsageApiService.ListFirmPrecedentsUsage(accessToken, firmId);
        precedentUsageDict = result.ToDictionary(a => a.PrecedentId, a => a);
      }
      catch (Exception ex)
      {
        _logger.Error(ex);
      }

      return precedentUsageDict;
    }

    public async Task<PrecedentUsage> CreatePrecedentUsage(string accessToken, string firmId, string userId, string precedentId, string documentVersionId)
    {
      PrecedentUsage result;
      try
      {
        // Both version fields start at the current document version, so IsShowPrecedentUsageWindow
        // returns false for this record until a different latest version is passed in. The initial
        // LastChoice of -2 is not positive, so if it reaches the default branch there it also
        // gives false.
        var precedentUsage = new PrecedentUsage()
        {
          PrecedentId = precedentId,
          VersionWhenChoiceMade = documentVersionId,
          LastUsedVersion = documentVersionId,
          LastChoice = -2,
          LastUpdateDate = DateTime.Now
        };

        result = await _precedentUsageApiService.CreatePrecedentUsage(accessToken, firmId, userId, precedentUsage);
      }
      catch (Exception ex)
      {
        // A failed create is reported as null rather than an exception, so callers must check for
        // it.
        result = null;
        _logger.Error(ex);
      }

      return result;
    }

    public async Task<PrecedentUsage> GetPrecedentUsage(string accessToken, string firmId, string precedentId)
    {
      PrecedentUsage result;
      try
      {
        result = await _precedentUsageApiService.GetPrecedentUsage(accessToken, firmId, precedentId);
      }
      catch (Exception ex)
      {
        result = null;
        _logger.Error(ex);
      }

      return result;
    }

    /// <summary>
    /// Response, PrecedentId, PrecedentType and Description must all be present under the root,
    /// since .Value on a missing element throws NullReferenceException.
    /// </summary>
    public PrecedentUsageResponse ReadPrecedentUsageResponse(string xmlResponse)
    {
      PrecedentUsageResponse precendentUsageResponse = null;
      var response = XElement.Parse(xmlResponse);

      // A Response of -9 makes the method return null. Any other value is parsed again with
      // int.Parse below, so it must be an integer.
      if (response.Element("Response").Value.ToInteger() != -9)
      {
        precendentUsageResponse = new PrecedentUsageResponse()
        {
          PrecedentId = response.Element("PrecedentId").Value,
          PrecedentType = response.Element("PrecedentType").Value,
          Response = int.Parse(response.Element("Response").Value),
          Description = response.Element("Description").Value,
        };

        // XElement.Value is never null, so this only tests that a UserChoice element exists.
        if (response.Element("UserChoice")?.Value != null)
        {
          UserChoice readUserChoice;
          // A PrecedentToUse child marks a customised choice that points at a replacement
          // precedent and always its latest version, so no version id is kept. Without that child
          // the choice is standard and carries its own version id and IsLatestVersion flag.
          if (response.Element("UserChoice").Element("PrecedentToUse") != null)
          {
            readUserChoice = new UserChoice
            {
              UserChoiceType = PrecedentUsageUserChoiceType.customised,
              PrecedentId = response.Element("UserChoice").Element("PrecedentToUse").Value,
              PrecedentType = response.Element("UserChoice").Element("PrecedentTypeToUse").Value,
              DocumentVersionId = null,
              IsLatestVersion = true
            };
          }
          else
          {
            readUserChoice = new UserChoice
            {
              UserChoiceType = PrecedentUsageUserChoiceType.standard,
              PrecedentId = response.Element("UserChoice").Element("PrecedentId").Value,
              PrecedentType = response.Element("UserChoice").Element("PrecedentType").Value,
              DocumentVersionId = response.Element("UserChoice").Element("DocumentVersionId").Value,
              IsLatestVersion = response.Element("UserChoice").Element("IsLatestVersion").Value.ToBoolean()
            };
          }

          precendentUsageResponse.Choice = readUserChoice;
        }
      }

      return precendentUsageResponse;
    }

    public bool IsShowPrecedentUsageWindow(string latestDocumentVersion, PrecedentUsage precedentUsage)
    {
      // A null latest version, or one equal to the last version used, never prompts, whatever the
      // stored choice.
      if (latestDocumentVersion == null || latestDocumentVersion == precedentUsage.LastUsedVersion)
      {
        return false;
      }

      var choice = (PrecedentUsageChoice)precedentUsage.LastChoice;
      switch (choice)
      {
        case PrecedentUsageChoice.UseLatestNeverAskAgain:
          return false;

        case PrecedentUsageChoice.UseLatestAskAgain:
          return true;

        case PrecedentUsageChoice.UseLatestAskAgainIfNewer:
        // These prompt only once the latest version differs from the one current when the user
        // chose: chosen at A and now B gives true, still A gives false.
        case PrecedentUsageChoice.IgnoreThisUpdate:
          return latestDocumentVersion != precedentUsage.VersionWhenChoiceMade;

        case PrecedentUsageChoice.PromptAlways:
          return latestDocumentVersion != precedentUsage.LastUsedVersion;

        default:
          // A positive LastChoice that is not a named choice counts days. Only calendar dates are
          // compared, so the time of day is ignored. For example, LastChoice 7 with a last update
          // 3 days ago gives 3 >= 7, false, while 8 days ago gives true.
          if (precedentUsage.LastChoice > 0)
          {
            return (int)(DateTime.Now.Date - precedentUsage.LastUpdateDate.Date).TotalDays >= precedentUsage.LastChoice;
          }
          else
            return false;
      }
    }

    /// <summary>
    /// With no stored versions to compare, only UseLatestAskAgain and PromptAlways prompt; any
    /// other value, including a day count, gives false.
    /// </summary>
    public bool IsShowPrecedentUsageWindow(int userChoice)
    {
      var choice = (PrecedentUsageChoice)userChoice;
      switch (choice)
      {
        case PrecedentUsageChoice.UseLatestNeverAskAgain:
          return false;

        case PrecedentUsageChoice.UseLatestAskAgain:
          return true;

        case PrecedentUsageChoice.UseLatestAskAgainIfNewer:
          return false;

        case PrecedentUsageChoice.PromptAlways:
          return true;

        case PrecedentUsageChoice.IgnoreThisUpdate:
          return false;

        default:
          return false;
      }
    }
  }
}

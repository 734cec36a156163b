using ElriZa.Services.Communication;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IPrecedentUsageService
    {
        /// <summary>
        /// Returns the response read by ReadPrecedentUsageResponse.
        /// </summary>
        Task<string> ShowPrecedentUsageWindow(string internalGUID, string precedentId, string precedentType);
        /// <summary>
        /// Keyed by precedent id, so each precedent appears at most once.
        /// </summary>
        Task<Dictionary<string, PrecedentUsage>> GetPrecedentUsageList(string accessToken, string firmId);
        Task<PrecedentUsage> GetPrecedentUsage(string accessToken, string firmId, string precedentId);
        PrecedentUsageResponse ReadPrecedentUsageResponse(string xmlResponse);
        Task<PrecedentUsage> CreatePrecedentUsage(
            string accessToken, string firmId, string userId, string precedentId, string documentVersionId);
        /// <summary>
        /// Compares latestDocumentVersion with the version recorded in precedentUsage.
        /// </summary>
        bool IsShowPrecedentUsageWindow(string latestDocumentVersion, PrecedentUsage precedentUsage);
        /// <summary>
        /// Takes a raw int, which is matched against PrecedentUsageChoice values.
        /// </summary>
        bool IsShowPrecedentUsageWindow(int userChoice);
    }

    /// <summary>
    /// Negative values record an outcome or a stored decision, and 0 means the user is always
    /// prompted.
    /// </summary>
    public enum PrecedentUsageChoice
    {
        PromptCancelled = -9,                
        PromptNotShown = -8,                // Prompt not shown because updates are assumed DS-initiated.
        // used for existing documents: 
        UseLatestNeverAskAgain = -4,        // "Apply to all" (+ Use latest)
        UseLatestAskAgain = -3,             // "Ask me next time" + Use latest
        /// <summary>
        /// Presumably prompts again only when a newer version exists.
        /// </summary>
        UseLatestAskAgainIfNewer = -2,   
        IgnoreThisUpdate = -1,              // "No" button selected (or cancel pressed).  New message will be displayed at next opportunity
        PromptAlways = 0                    // "ask" user selected
    }
}

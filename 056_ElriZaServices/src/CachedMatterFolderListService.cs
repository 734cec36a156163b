/*
 * Wraps another folder-list service with an in-memory cache for this instance, keyed by matter ID
 * only, so each matter's list is fetched once and then served from memory. Entries are never
 * evicted or refreshed, and the token is not part of the key.
 */
namespace ElriZa.Services
{
    using ElriZa.Services.Contracts;
    using ElriZa.Services.Logging;
    using ElriZa.Services.Contracts.Model;
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;

    public class CachedMatterFolderListService : IMatterFolderListService
    {
        private readonly ILogger _logger;
        private readonly IMatterFolderListService _matterFolderListService;
        private readonly Dictionary<string, List<MatterFolderInfo>> _matterFolderInfoCache;

        public CachedMatterFolderListService(IMatterFolderListService matterFolderListService)
        {
            _logger = LoggerFactory.Create<MatterFolderListService>();
            _matterFolderInfoCache = new Dictionary<string, List<MatterFolderInfo>>();
            _matterFolderListService = matterFolderListService;
        }

        public async Task<List<MatterFolderInfo>> GetMatterFolderList(string matterId, string leapToken)
        {
            try
            {
                if (_matterFolderInfoCache.ContainsKey(matterId))
                {
                    return _matterFolderInfoCache[matterId];
                }
                
                var matterFolderInfoList = await _matterFolderListService.GetMatterFolderList(matterId, leapToken);
                
                // The key is checked again because Add throws on a duplicate key, and another call
                // for the same matter may have stored a list during the await. In that case the
                // first stored list stays cached. A null result is cached too.
                if (!_matterFolderInfoCache.ContainsKey(matterId))
                {
                    _matterFolderInfoCache.Add(matterId, matterFolderInfoList);
                }
                return matterFolderInfoList;
            }
            catch (Exception ex)
            {
                // Any failure is logged and turned into a null result, which is not cached. This
                // includes a null matterId, which the dictionary rejects.
                _logger.Error(ex);
                return null;
            }
        }
    }
}

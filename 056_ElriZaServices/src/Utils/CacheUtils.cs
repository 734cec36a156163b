/*
 * Returns a cached value, or computes and caches it: on a miss getDataFunc is awaited and its
 * result stored for absoluteExpiration minutes from now, 30 by default; if getDataFunc throws,
 * nothing is stored and the exception reaches the caller.
 */
using Microsoft.Extensions.Caching.Memory;
using System;
using System.Threading.Tasks;

namespace ElriZa.Services.Utils
{
    public static class CacheUtils
    {
        public const double AbsoluteExpiration = 30; //mins

        public static async Task<T> GetOrSetInMemoryCache<T>(IMemoryCache memoryCache, string cacheKey, Func<Task<T>> getDataFunc, double absoluteExpiration = AbsoluteExpiration)
        {
            if (!memoryCache.TryGetValue(cacheKey, out T cacheValue))
            {
                cacheValue = await getDataFunc();
                MemoryCacheEntryOptions options = new MemoryCacheEntryOptions()
                    .SetAbsoluteExpiration(TimeSpan.FromMinutes(absoluteExpiration));
                memoryCache.Set(cacheKey, cacheValue, options);
            }

            return cacheValue;
        }
    }
}

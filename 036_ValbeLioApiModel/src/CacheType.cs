/*
 * Cache kinds; MEMORY is zero, so an unset value reads as MEMORY.
 */
namespace ValbeLio.Api.Model
{
    public enum CacheType
    {
        MEMORY,
        LEVELDB,
        REDIS
    }
}

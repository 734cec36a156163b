/*
 * Maps an object given as the request to type T.
 */
namespace ElriZa.Core.Services
{
    public interface IMapperService
    {
        T Map<T>(object request);
    }
}

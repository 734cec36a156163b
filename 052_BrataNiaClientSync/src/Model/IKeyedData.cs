/*
 * Exposes a key through GetKey; because TKey is covariant (out), an IKeyedData<string> can be used
 * as an IKeyedData<object>.
 */
namespace BrataNia.Client.Sync.Model
{
    public interface IKeyedData<out TKey>
    {
        TKey GetKey();
    }
}

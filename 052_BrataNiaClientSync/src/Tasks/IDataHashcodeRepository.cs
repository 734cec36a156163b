/*
 * Keyed Hashcode store; T is contravariant, appearing only as input.
 */
namespace BrataNia.Client.Sync.Tasks
{
    internal interface IDataHashcodeRepository<in T>
    {
        void Put(T key, Hashcode hcode);

        Hashcode Get(T key);

        void Purge();
    }

}

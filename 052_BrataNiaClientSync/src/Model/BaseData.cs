/*
 * Wraps a non-null payload with a retry counter, and layers an XML variant and a keyed XML variant
 * on top for the sync model types.
 */
using System.Xml.Linq;
using BrataNia.Common;

namespace BrataNia.Client.Sync.Model
{
    public class BaseData<T>
    {
        public BaseData(T data)
        {
            Arguments.EnsureNotNull(data, "data");
            Data = data;
            // RetryCount starts at zero, and nothing in these classes changes it, so callers own
            // incrementing it.
            RetryCount = 0;
        }

        public virtual T Data { get; }

        public int RetryCount { get; set; }
    }

    public abstract class LeapData : BaseData<XElement>
    {
        protected LeapData(XElement dataXml) : base(dataXml)
        {
        }
    }

    public abstract class KeyedLeapData<TKey> : LeapData, IKeyedData<TKey>
    {
        public abstract TKey GetKey();

        protected KeyedLeapData(XElement dataXml)
            : base(dataXml)
        {
        }
    }
}

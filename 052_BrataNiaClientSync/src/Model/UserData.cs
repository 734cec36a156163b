using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Non-generic base for user XML data; the generic subclass adds an abstract GetKey, which Task
    /// implements with a Guid.
    /// </summary>
    public abstract class UserData : BaseData<XElement>
    {
        protected UserData(XElement dataXml) : base(dataXml)
        {
        }
    }

    public abstract class UserData<TKey> : UserData
    {
        public abstract TKey GetKey();

        protected UserData(XElement dataXml) : base(dataXml)
        {
        }
    }
}

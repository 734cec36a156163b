using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// One recorded user activity; several go to the server in one Activities element.
    /// </summary>
    public class Activity : UserData
    {
        public Activity(XElement activityXml) : base(activityXml)
        {
        }

        public XElement ToXml()
        {
            return Data;
        }
    }
}

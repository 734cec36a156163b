/*
 * Wraps a task code fees XML element, adding no members.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class TaskCodeFees : BaseData<XElement>
    {
        public TaskCodeFees (XElement taskCodeFeesXml): base (taskCodeFeesXml) {

        }
    }
}

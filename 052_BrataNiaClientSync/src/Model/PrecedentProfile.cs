/*
 * Wraps one precedent profile keyed by PrecedentProfileId. It reads state, author, delete code and
 * name as required values and lists the matter type ids the profile holds.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class PrecedentProfile : KeyedLeapData<string>
    {
        public PrecedentProfile(XElement data)
            : base(data)
        { }

        #region Properties

        public string PrecedentProfileId => GetKey();

        public string State => XmlHelper.Get<string>(Data, "State");

        public int AuthorId => XmlHelper.Get<int>(Data, "AuthorId");

        public int DeleteCode => XmlHelper.Get<int>(Data, "DeleteCode");

        public string Name => XmlHelper.Get<string>(Data, "Name");

        #endregion

        #region Public Members

        public override string GetKey()
        {
            return XmlHelper.Get<string>(Data, "PrecedentProfileId");
        }

        public IEnumerable<string> GetMatterTypeIdList()
        {
            // Select is lazy, so the element values are read when the result is enumerated, not
            // when the method is called.
            return XmlHelper.FindMany(Data, "MatterTypeId").Select(mtid => mtid.Value);
        }

        #endregion
    }
}

/*
 * Reads the firm's SuperDiary flag once, at construction, into UseSuperDiary, so later changes to
 * Data don't update it.
 */
using System.Xml.Linq;
using Leap.Common.XmlHelper;

namespace BrataNia.Client.Sync.Model
{
	public sealed class FirmInfo : LeapData
	{
		public bool UseSuperDiary { get; }

		public FirmInfo(XElement firmsXml)
			: base(firmsXml)
		{
            UseSuperDiary = Data.GetOptional<bool>("SuperDiary");
		}
	}
}

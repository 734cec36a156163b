/*
 * Describes a stored data file by length, location and SyncDataType for contract serialization,
 * and can also render itself as XML. DataFileList is its collection contract.
 */
using System.Runtime.Serialization;
using System.Xml.Linq;

namespace BrataNia.Contracts.DataContracts
{
	[DataContract]
	public class DataFile
	{

		[DataMember(IsRequired = true)]
		public long Length { get; set; }

		[DataMember(IsRequired = true)]
		public string Location { get; set; }

        [DataMember]
		public SyncDataType DataType { get; set; }

		/// <summary>
		/// The element names are fixed here and do not follow the contract. A null Location
		/// produces an empty Location element.
		/// </summary>
		public XElement ToXml()
		{
			return new XElement ("DataFile",
				new XElement("Length", Length),
				new XElement("Location", Location),
				new XElement("DataType", DataType)
			);
		}
	}

	[CollectionDataContract]
	public class DataFileList : System.Collections.ObjectModel.Collection<DataFile> {}
}

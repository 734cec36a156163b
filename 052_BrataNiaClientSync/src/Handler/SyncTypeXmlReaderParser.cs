/*
 * Finds the sync type of a file by scanning for its first Sync element and converting that
 * element's Type attribute to a SyncDataType.
 */
using System;
using System.Xml;
using BrataNia.Common;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Handler
{
	internal class SyncTypeXmlReaderParser : ISyncTypeParser
	{
		public SyncDataType Parse(string syncfile)
		{
			Arguments.EnsureNotNullOrEmpty(syncfile, "syncfile can not be null or empty.");
			using (var reader = XmlReader.Create(syncfile))
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.Element && reader.Name == "Sync")
					{
						if (!reader.MoveToAttribute("Type"))
						{
							throw new XmlException(
									"Sync element missing expected attribute Type does not present.");
						}
						// Enum.Parse is case sensitive and throws for an unknown name; for
						// example, a Type of MatterPackage gives SyncDataType.MatterPackage.
						return (SyncDataType)Enum.Parse(typeof(SyncDataType), reader.Value);
					}
				}
			}
			// Reached only when the file contains no Sync element.
			throw new UnknownSyncDataTypeException(syncfile + " is of unknown sync type.");
		}
	}
}

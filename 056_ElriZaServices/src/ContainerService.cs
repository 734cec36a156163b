/*
 * Reads the container list XML file and turns its Container and Precedent records into
 * ContainerInfo entries. It leaves out records whose DocumentType contains "xls", and also hidden
 * and deleted records unless the flags ask for them. When the file loads as null, an empty list is
 * returned.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Utils;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Extensions;

namespace ElriZa.Services
{
    public class ContainerService : IContainerService
    {
        private ILeapPathService _leapPathService;
        public ContainerService(ILeapPathService leapPathService)
        {
            _leapPathService = leapPathService;
        }

        public List<ContainerInfo> GetContainerList(bool viewAllDocumentTypes, bool viewDeletedDocuments)
        {
            var containerList = XMLUtil.LoadXMLFile(_leapPathService.ContainerListXMLPath);
            List<ContainerInfo> containers = new List<ContainerInfo>();

            if (containerList != null)
            {
                // The queries are lazy: each flag adds another where clause, and all the filtering
                // runs when the foreach enumerates the records.
                var records = (from c in containerList.Elements()
                               where (c.Name == "Container" || c.Name == "Precedent") &&
                                     !c.Element("DocumentType").Value.Contains("xls")
                               select c);

                if (!viewAllDocumentTypes)
                {
                    records = (from c in records
                               where !c.Element("Hide").Value.ToBoolean()
                               select c);
                }

                if (!viewDeletedDocuments)
                {
                    // Only records whose DeleteCode is exactly the text "0" are kept.
                    records = (from c in records
                               where c.Element("DeleteCode").Value == "0"
                               select c);
                }

                foreach (XElement record in records)
                {
                    // A record whose ContainerId is empty or "0" takes its CustomGUID as the id
                    // instead. For example, ContainerId "0" with CustomGUID "g1" gives ContainerId
                    // "g1".
                    var containerId = record.Element("ContainerId").Value;
                    var containerName = record.Element("Name").Value;

                    //swap the value for custom docs.
                    if (string.IsNullOrEmpty(containerId) || containerId == "0")
                        containerId = record.Element("CustomGUID").Value;

                    // Hidden and Deleted are always filled from the record, so when the view flags
                    // let those records through, the caller can still tell them apart.
                    containers.Add(new ContainerInfo
                    {
                        ContainerId = containerId,
                        ContainerName = containerName,
                        Hidden = record.Element("Hide").Value.ToBoolean(),
                        Deleted = record.Element("DeleteCode").Value.ToBoolean()
                    });
                }
            }

            return containers;
        }
    }
}

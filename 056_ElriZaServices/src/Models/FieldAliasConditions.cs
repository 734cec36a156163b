/*
 * Holds a pair of matter type id and state, filled either from elements of matter XML or from two
 * strings.
 */
using System.Xml.Linq;

namespace ElriZa.Services.Models;

public class FieldAliasConditions
{
    public string? MatterTypeId { get; set; }

    public string? State { get; set; }

    public FieldAliasConditions(XElement MatterXml)
    {
        // Both elements must exist; a missing one throws NullReferenceException.
        MatterTypeId = MatterXml.Element("MatterType_MatterTypeId")!.Value;
        State = MatterXml.Element("State")!.Value;
    }

    public FieldAliasConditions(string matterTypeId, string state)
    {
        MatterTypeId = matterTypeId;
        State = state;
    }
}

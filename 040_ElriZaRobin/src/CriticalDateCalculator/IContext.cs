/*
 * Context for the critical date calculator: the critical dates and saved state as XML elements,
 * plus the server region.
 */
namespace ElriZa.Robin.CriticalDateCalculator
{
    using System.Collections.Generic;
    using System.Xml.Linq;

    public interface IContext
    {
        List<XElement> CriticalDatesXML { get; set; }
        XElement SavedXML { get; set; }
        ServerLocation ServerLocation { get; set; }
    }
}

/*
 * Carries the calculator's input into the window, where AutoMapper copies its IContext properties
 * onto the shared Context.
 */
using ElriZa.Robin.PrismCommon;
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Robin.CriticalDateCalculator
{
    public class CriticalDateCalculatorInput : WindowInputBase, IContext
    {
        public List<XElement> CriticalDatesXML { get; set; }

        public XElement SavedXML { get; set; }

        public ServerLocation ServerLocation { get; set; }
    }
}

/*
 * Pairs a calculated result date with a critical-date XML element.
 */
using System;
using System.Xml.Linq;

namespace ElriZa.Robin.CriticalDateCalculator
{
    public class CriticalDateCalculatorOutput
    {
        public DateTime ResultDate { get; set; }

        public XElement CriticalDateXml { get; set; }
    }
}

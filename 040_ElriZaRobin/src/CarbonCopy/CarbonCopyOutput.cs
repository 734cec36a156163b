/*
 * Result of the carbon-copy window: the carbon-copy value string and the selected cards.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Robin.CarbonCopy
{
    public class CarbonCopyOutput
    {
        public string CCValueString { get; set; }
        public List<CardInfo> SelectedCards { get; set; }
    }
}

using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Robin.CarbonCopy
{
    /// <summary>
    /// Input for the carbon-copy window; its values are mapped onto the shared Context.
    /// </summary>
    public class CarbonCopyInput : WindowInputBase, IContext
    {
        public List<CardInfo> SelectedCards { get; set; }
    }
}

using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Robin.CarbonCopy
{
    /// <summary>
    /// Cards selected for carbon copy.
    /// </summary>
    public interface IContext
    {
        List<CardInfo> SelectedCards { get; set; }
        string WindowTitle { get; set; }
    }
}

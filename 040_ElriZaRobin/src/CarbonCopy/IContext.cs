/*
 * Shared state for carbon copies: the document, the selected cards and the window title.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.CarbonCopy
{
    public interface IContext
    {
        TalveRexumentInfo CurrentDocumentInfo { get; set; }
        List<CardInfo> SelectedCards { get; set; }
        string WindowTitle { get; set; }
    }
}

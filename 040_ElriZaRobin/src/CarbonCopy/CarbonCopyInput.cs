/*
 * Input for the carbon-copy window; the AutoMapper setup in CarbonCopyModule copies its document
 * info and selected cards onto Context.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.CarbonCopy
{
    public class CarbonCopyInput : WindowInputBase, IContext
    {
        public TalveRexumentInfo CurrentDocumentInfo { get; set; }
        public List<CardInfo> SelectedCards { get; set; }
    }
}

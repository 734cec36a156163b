/*
 * Context for the field properties dialog: the current document info and a list of Word content
 * controls.
 */
namespace ElriZa.Robin.FieldProperties
{
    using System.Collections.Generic;

    using Microsoft.Office.Interop.Word;
    using ElriZa.Services;

    public interface IContext
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        IList<ContentControl> ContentControls { get; set; }
    }
}

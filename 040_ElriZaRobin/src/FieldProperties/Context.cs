/*
 * Holds the current document and content controls the view model reads, filled by mapping from the
 * window input.
 */
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.FieldProperties
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public IList<ContentControl> ContentControls { get; set; }
    }
}

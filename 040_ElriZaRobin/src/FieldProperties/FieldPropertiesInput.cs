/*
 * Carries the window's input, the document and content controls, which are copied by matching
 * property names onto Context.
 */
using ElriZa.Robin.PrismCommon;
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;
using ElriZa.Services;

namespace ElriZa.Robin.FieldProperties
{
    public class FieldPropertiesInput : WindowInputBase, IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public IList<ContentControl> ContentControls { get; set; }
    }
}

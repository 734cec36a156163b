/*
 * Window input with the same two property names as Context, so AutoMapper can copy it onto
 * IContext by name.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;

namespace ElriZa.Robin.ImportTemplate
{
    public class ImportTemplateInput : WindowInputBase, IContext
    {
        public TalveRexumentInfo CurrentTalveRexumentInfo { get; set; }
        public string CurrentTemplate { get; set; }
    }
}

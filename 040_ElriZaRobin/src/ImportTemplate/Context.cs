/*
 * Carries the current document info and template name for the import-template feature through the
 * IContext contract.
 */
using Prism.Events;
using ElriZa.Services;

namespace ElriZa.Robin.ImportTemplate
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentTalveRexumentInfo { get; set; }
        public string CurrentTemplate { get; set; }
    }
}

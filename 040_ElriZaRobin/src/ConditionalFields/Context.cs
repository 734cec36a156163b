/*
 * Default IContext implementation, registered as the module's singleton to hold the current
 * document.
 */
using ElriZa.Services;

namespace ElriZa.Robin.ConditionalFields
{
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
    }
}

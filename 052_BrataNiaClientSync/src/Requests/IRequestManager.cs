/*
 * A request manager that is both disposable and a registered object; Collect returns an
 * IRequestManager, so calls can be chained.
 */
using BrataNia.Client.Sync.Helper;

namespace BrataNia.Client.Sync.Requests
{
    public interface IRequestManager : System.IDisposable, IRegisteredObject
    {
        IRequestManager Collect();
    }
}

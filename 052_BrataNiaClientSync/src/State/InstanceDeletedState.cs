/*
 * Behaves exactly like InstanceRetiredState and differs only in its ToString name.
 */
namespace BrataNia.Client.Sync.State
{
  internal class InstanceDeletedState : InstanceRetiredState
  {
    public override string ToString()
    {
      return "InstanceDeletedState";
    }
  }
}

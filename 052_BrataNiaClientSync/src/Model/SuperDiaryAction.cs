/*
 * Whether a super diary item is assigned to a matter or removed from one.
 */
namespace BrataNia.Client.Sync.Model
{
    public enum SuperDiaryAction
    {
        Assign_To_Matter,
        Remove_From_Matter
    }
}

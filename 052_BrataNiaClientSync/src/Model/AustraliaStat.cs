/*
 * The eight Australian states and territories by abbreviation; ACT is the zero value.
 */
namespace BrataNia.Client.Sync.Model
{
    public enum AustraliaStat
    {
        ACT,
        NT,
        NSW,
        QLD,
        TAS,
        WA,
        SA,
        VIC
    }
}

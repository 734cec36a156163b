/*
 * Direction in which a critical date calculation counts: after or before.
 */
namespace ElriZa.Robin.CriticalDateCalculator
{
    public enum DateDirection
    {
        After,
        Before
    }
}

/*
 * Server regions the calculator can be told about; Unknown is first, so it is the default zero
 * value.
 */
namespace ElriZa.Robin.CriticalDateCalculator
{
    public enum ServerLocation
    {
        Unknown,

        AU,

        UK,

        US,

        CA
    }
}

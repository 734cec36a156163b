/*
 * Interval units for date arithmetic; only BusinessDays has a Description, which gives it a spaced
 * name.
 */
namespace ElriZa.Robin.CriticalDateCalculator
{
    using System.ComponentModel;

    public enum LEAPDateIntervals
    {
        Days,

        [Description("Business Days")]
        BusinessDays,

        Weeks,

        Months,

        Years
    }
}

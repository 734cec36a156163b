/*
 * Formats a byte count in a chosen unit with two decimals, using the enum's position as the power
 * of 1024: 1536 in KB gives 1.50.
 */
using System;

namespace ElriZa.Services.Utils
{
    public static class ByteSizeUtil
    {
        public static string ToSize(this long value, SizeUnits unit)
        {
            return (value / (double)Math.Pow(1024, (long)unit)).ToString("0.00");
        }

        public enum SizeUnits
        {
            Byte, KB, MB, GB, TB, PB, EB, ZB, YB
        }
    }
}

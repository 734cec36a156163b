using System;

namespace ElriZa.Utilities.Extensions
{
    public static class DateTimeExtensions
    {
        /// <summary>
        /// Cuts the time down to a whole multiple of the span, e.g. to whole seconds with TimeSpan.FromSeconds(1).
        /// </summary>
        public static DateTime Truncate(this DateTime dateTime, TimeSpan timeSpan)
        {
            if (timeSpan == TimeSpan.Zero) return dateTime;
            return dateTime.AddTicks(-(dateTime.Ticks % timeSpan.Ticks));
        }
    }
}

/*
 * Converts document statistics to the largest monthly TotalSize rounded up to a whole number, so
 * 12.3 becomes 13; null input yields 0. Converting back is not supported.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using Leap.Common.Dashboard.Models;

namespace RenteFen.Client.FrontView.DocumentStatistics.Converters {
  [ValueConversion(typeof(DashboardDocumentStatistics), typeof(double))]
  public class MaxTotalSizeConverter : IValueConverter {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
      return value == null ? 0 : Math.Ceiling(((DashboardDocumentStatistics)value).MonthlySummaries.Max(s => s.TotalSize));
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
      throw new NotSupportedException();
    }
  }
}

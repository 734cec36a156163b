/*
 * Converts document statistics to the size unit of its first monthly summary, falling back to Byte
 * when the statistics are null. Only the first month is inspected. An empty summary list makes
 * First throw, and converting back is unsupported.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using Leap.Common.Dashboard.Models;

namespace RenteFen.Client.FrontView.DocumentStatistics.Converters {
  [ValueConversion(typeof(DashboardDocumentStatistics), typeof(DashboardDocumentSizeUnit))]
  public class SizeUnitConverter : IValueConverter {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
      var documentStatistics = (DashboardDocumentStatistics)value;
      return documentStatistics == null ? DashboardDocumentSizeUnit.Byte : documentStatistics.MonthlySummaries.First().SizeUnit;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
      throw new NotSupportedException();
    }
  }
}

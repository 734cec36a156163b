/*
 * Maps a bound MatterInfo to a status key: "NotConfirmed" when its status text contains "??",
 * otherwise "NonCurrent" for a matter that is not current, otherwise empty. Converting back is not
 * supported.
 */
using ElriZa.Services.Contracts.Model;
using System;
using System.Globalization;
using System.Windows.Data;

namespace ElriZa.Robin.AssignToMatter.Converters
{
    public class MatterStatusValueConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			var matterInfo = value as MatterInfo;
			if(matterInfo == null)
			{
				return string.Empty;
			}
			// Runs before the IsCurrent test, so a matter that is both unconfirmed and not current
			// yields "NotConfirmed". A null status skips this test.
			if(matterInfo.MatterStatus?.IndexOf("??") >= 0)
			{
				return "NotConfirmed";
			}
			if(!matterInfo.IsCurrent)
			{
				return "NonCurrent";
			}
			return string.Empty;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}

    }
}

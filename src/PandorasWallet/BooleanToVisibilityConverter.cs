/*
 * Turns a bound boolean into a Visibility for XAML binding: true shows the element and false
 * collapses it. Converting back is not supported.
 */
using System;
using System.Windows.Data;
using System.Windows;

namespace PandorasWallet
{
	public class BooleanToVisibilityConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			// A null or non-boolean value makes this cast throw.
			return (bool)value ? Visibility.Visible : Visibility.Collapsed;
		}

		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}
}

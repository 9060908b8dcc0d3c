/*
 * Display converter for data bindings that removes the "_[scheduled_deletion]" marker from an
 * account name, so wallets awaiting deletion show their plain name.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Data;

namespace PandorasWallet
{
    public class AccountNameConverter : IValueConverter
    {
        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return ((string)value).Replace("_[scheduled_deletion]", string.Empty);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The binding must stay one-way, because the stripped marker cannot be put back.
            throw new NotSupportedException();
        }

        #endregion
    }
}

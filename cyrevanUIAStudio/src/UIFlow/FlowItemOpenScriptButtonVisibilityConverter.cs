/*
 * Decides whether the open-script button is shown: a non-empty string, or a FlowItem whose
 * FileReference is non-empty, gives Visible, and null or any other value gives Hidden.
 */
using System;
using System.Windows.Data;
using System.Windows;

namespace cyrevan.UIAStudio.UIFlow
{
    public class FlowItemOpenScriptButtonVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is string)
            {
                string sitm = (string)value;
                if (!string.IsNullOrEmpty(sitm))
                {
                    return Visibility.Visible;
                }
            }
            else if (value is FlowItem)
            {
                FlowItem fitm = (FlowItem)value;
                if (!string.IsNullOrEmpty(fitm.FileReference))
                {
                    return Visibility.Visible;
                }
            }
            // Hidden rather than Collapsed keeps the button's layout space reserved.
            return Visibility.Hidden;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The binding is one-way only; converting back always throws.
            throw new NotSupportedException();
        }
    }
}

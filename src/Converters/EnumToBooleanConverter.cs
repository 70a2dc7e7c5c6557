/*
 * Binds one enum property to several checkable controls. Each control passes a member name as its
 * parameter and is checked when the value's name equals it. Only a control that becomes checked
 * writes its member back.
 */
using Aufgaben.Base;
using System;
using System.Globalization;

namespace Aufgaben.Converters
{
    public class EnumToBooleanConverter : BaseValueConverter<EnumToBooleanConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null || parameter is not string paramString)
            {
                return false;
            }

            // The comparison is ordinal, so the parameter must match the member name exactly,
            // including case.
            return string.Equals(value.ToString(), paramString, StringComparison.Ordinal);
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is bool isChecked && isChecked &&
                parameter is string paramString &&
                targetType != null &&
                targetType.IsEnum &&
                Enum.IsDefined(targetType, paramString))
            {
                return Enum.Parse(targetType, paramString);
            }

            // Unchecking returns UnsetValue, so no value is written. Only the newly checked
            // control sets the property.
            return System.Windows.DependencyProperty.UnsetValue;
        }
    }
}

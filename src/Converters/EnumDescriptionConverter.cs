/*
 * Shows enum values by the text of their Description attribute, or by the member name when there
 * is none. It maps such text back to the enum member by walking the target type's fields.
 */
using Aufgaben.Base;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;
using System.Windows.Data;

namespace Aufgaben.Converters
{
    public class EnumDescriptionConverter : BaseValueConverter<EnumDescriptionConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is Enum enumValue)
            {
                // The lookup uses the value's ToString as a field name. A combined flags value or
                // an undefined number finds no field, and its plain string form is returned.
                FieldInfo? fieldInfo = enumValue.GetType().GetField(enumValue.ToString());
                if (fieldInfo != null)
                {
                    DescriptionAttribute? descriptionAttribute = fieldInfo.GetCustomAttribute<DescriptionAttribute>();
                    return descriptionAttribute?.Description ?? enumValue.ToString();
                }
            }

            // Non-enum input becomes its string form, and null becomes an empty string.
            return value?.ToString() ?? string.Empty;
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Each field's description, or its name without one, is compared with the incoming
            // text, and the first match is parsed back into the enum.
            foreach (FieldInfo fieldInfo in targetType.GetFields())
            {
                DescriptionAttribute? descriptionAttribute = fieldInfo.GetCustomAttribute<DescriptionAttribute>();
                string description = descriptionAttribute?.Description ?? fieldInfo.Name;
                if ((string)value == description)
                {
                    return Enum.Parse(targetType, fieldInfo.Name);
                }
            }

            // When nothing matches, Binding.DoNothing leaves the source property unchanged.
            return System.Windows.Data.Binding.DoNothing;
        }
    }
}

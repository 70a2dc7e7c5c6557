using Aufgaben.Base;
using System;
using System.Globalization;

namespace Aufgaben.Converters
{
    /// <summary>
    /// Farbe eines Tag-Chips aus TagBrushes: der Parameter "Foreground" gibt die Schriftfarbe, sonst den Hintergrund.
    /// </summary>
    public class TagToBrushConverter : BaseValueConverter<TagToBrushConverter>
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (parameter as string) == "Foreground"
                ? TagBrushes.Foreground(value as string)
                : TagBrushes.Background(value as string);
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}

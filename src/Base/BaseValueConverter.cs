using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;

namespace Aufgaben.Base
{
    /// <summary>
    /// Basis für WPF-Konverter; als MarkupExtension direkt in XAML nutzbar ({conv:Name}),
    /// mit einer gemeinsamen Instanz je Konverter.
    /// </summary>
    public abstract class BaseValueConverter<T> : MarkupExtension, IValueConverter where T : class, new()
    {
        private static T? _converter;

        public override object ProvideValue(IServiceProvider serviceProvider) => _converter ??= new T();

        public abstract object Convert(object value, Type targetType, object parameter, CultureInfo culture);

        public abstract object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture);
    }
}

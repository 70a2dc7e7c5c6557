/*
 * A WPF validation rule that fails with a fixed message for null, empty, whitespace-only or
 * non-string values, and passes everything else.
 */
using System.Globalization;
using System.Windows.Controls;

namespace Aufgaben.Validations
{
    public class NotEmptyValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            // A non-string value becomes null through the as cast, so it fails the same way an
            // empty string does.
            if (string.IsNullOrWhiteSpace(value as string))
                return new ValidationResult(false, "Titel darf nicht leer sein.");
            return ValidationResult.ValidResult;
        }
    }
}

using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Controls;

namespace InSight.UiMain.UiCamera.Dialogs;
/// <summary>
/// Accepts a single label made of letters, digits and inner hyphens; dots are rejected, so "cam-01"
/// passes and "cam.local" fails.
/// </summary>
public class HostnameValidationRule : ValidationRule
{
    public override ValidationResult Validate(object value, CultureInfo cultureInfo)
    {
        string input = value as string;

        // Null, non-string and whitespace-only input all return the empty message.
        if (string.IsNullOrWhiteSpace(input))
            return new ValidationResult(false, "Hostname cannot be empty.");

        // Hostname length check (RFC: max 255 characters)
        if (input.Length > 255)
            return new ValidationResult(false, "Hostname is too long.");

        // Hostname regex (allows letters, numbers, and hyphens but not starting/ending with a hyphen)
        string hostnameRegex = @"^[a-zA-Z0-9]([-a-zA-Z0-9]*[a-zA-Z0-9])?$";

        // The pattern is anchored, so any character outside the set anywhere in the input fails.
        if (!Regex.IsMatch(input, hostnameRegex))
            return new ValidationResult(false, "Hostname contains invalid characters.");

        return ValidationResult.ValidResult;
    }
}

/*
 * Two WPF validation rules that accept only non-blank IPv4 text; the Full variant, used by the
 * camera dialog, also rejects text that IPAddress.TryParse accepts but does not reproduce exactly.
 */
using System.Globalization;
using System.Windows.Controls;
using System.Net;

namespace InSight.UiMain.UiCamera.Dialogs
{
    /// <summary>
    /// Checks blankness, parsing and IPv4 family only, so a shortened entry like "10.1" is accepted
    /// here.
    /// </summary>
    public class IpAddressValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string ipAddress = value as string;

            if (string.IsNullOrWhiteSpace(ipAddress))
                return new ValidationResult(false, "IP address cannot be empty.");

            // Check if the IP is valid
            if (!IPAddress.TryParse(ipAddress, out IPAddress parsedIP))
                return new ValidationResult(false, "Invalid IP address format.");

            // Ensure it's IPv4
            if (parsedIP.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork)
                return new ValidationResult(false, "Only IPv4 addresses are allowed.");

            return ValidationResult.ValidResult;
        }
    }
    public class IpAddressFullValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string ipAddress = value as string;

            if (string.IsNullOrWhiteSpace(ipAddress))
                return new ValidationResult(false, "IP address cannot be empty.");

            // Check if the IP is valid
            if (!IPAddress.TryParse(ipAddress, out IPAddress parsedIP))
                return new ValidationResult(false, "Invalid IP address format.");

            if (parsedIP.ToString() != ipAddress)
                return new ValidationResult(false, "IP address not complete.");

            // Ensure it's IPv4
            if (parsedIP.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork)
                return new ValidationResult(false, "Only IPv4 addresses are allowed.");

            // Reached only when the text is non-blank, parses, round-trips exactly and is IPv4.
            return ValidationResult.ValidResult;
        }
    }
}

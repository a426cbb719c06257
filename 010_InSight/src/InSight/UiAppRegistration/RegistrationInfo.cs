// ReSharper disable PropertyCanBeMadeInitOnly.Global
namespace InSight.UiAppRegistration
{
    /// <summary>
    /// Plain data holder for one registration's details, kept as display text. Every field starts
    /// empty rather than null.
    /// </summary>
    public class RegistrationInfo
    {
        public string ApplicationId { get; set; } = string.Empty;
        public string Version { get; set; } = string.Empty;
        public string Email { get; set; } = string.Empty;
        public string ExpiryDate { get; set; } = string.Empty;
    }
}

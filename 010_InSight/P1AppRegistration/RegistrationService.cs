using System.Net.Http.Json;
using System.Text;

namespace P1AppRegistration;

/// <summary>
/// The program's registration: a user registers with an e-mail address at the registration
/// server, which mails a registration key; the key, once entered, is checked and kept in the
/// registration folder. The program counts as registered while a valid key for it is kept there.
/// </summary>
public class RegistrationService
{
    public enum ReturnCode { Ok, Failed, InputKey }

    private readonly string _applicationId;
    private readonly string _version;
    private readonly string _registrationFolder;
    private readonly Uri _serverUrl;
    private static readonly HttpClient _http = new() { Timeout = TimeSpan.FromSeconds(30) };

    /// <param name="applicationId">The program registered.</param>
    /// <param name="version">Its version.</param>
    /// <param name="registrationFolder">Where the keys are kept.</param>
    /// <param name="serverUrl">The registration server (from the program's settings).</param>
    public RegistrationService(string applicationId, string version, string registrationFolder, Uri serverUrl)
    {
        _applicationId = applicationId;
        _version = version;
        _registrationFolder = registrationFolder;
        _serverUrl = serverUrl;
    }

    /// <summary>Raised with the new state when the registration changes.</summary>
    public event Action<bool> RegisterEvent;

    public RegistrationKeyValidator RegistrationKeyValidator { get; } = new();

    private string KeyFile(string email) =>
        Path.Combine(_registrationFolder, $"{_applicationId}_{Convert.ToHexString(Encoding.UTF8.GetBytes(email.ToLowerInvariant()))}.key");

    /// <summary>The keys kept in the registration folder.</summary>
    public List<string> GetRegistrationKeyList() =>
        Directory.Exists(_registrationFolder)
            ? Directory.GetFiles(_registrationFolder, $"{_applicationId}_*.key").Select(f => File.ReadAllText(f).Trim()).ToList()
            : [];

    private (string Email, DateTime? Expires)? CurrentRegistration
    {
        get
        {
            foreach (string key in GetRegistrationKeyList())
            {
                if (RegistrationKeyValidator.GetRegistrationKeyInfo(key, out _, out string applicationId, out _, out string email, out DateTime? expires)
                    && applicationId == _applicationId)
                    return (email, expires);
            }
            return null;
        }
    }

    public bool IsRegistered => CurrentRegistration != null;
    public string Email => CurrentRegistration?.Email ?? string.Empty;
    public DateTime? ExpiryDate => CurrentRegistration?.Expires;

    public string RegistrationInfoAsText =>
        CurrentRegistration is { } r
            ? $"{_applicationId} {_version} registered to {r.Email}{(r.Expires.HasValue ? $", expires {r.Expires:d}" : string.Empty)}"
            : $"{_applicationId} {_version} is not registered";

    /// <summary>True where <paramref name="registrationKey"/> is a valid key of this program for <paramref name="email"/>.</summary>
    public bool IsKeyValid(string registrationKey, string email) =>
        RegistrationKeyValidator.GetRegistrationKeyInfo(registrationKey, out _, out string applicationId, out _, out string keyEmail, out _)
        && applicationId == _applicationId
        && string.Equals(keyEmail, email, StringComparison.OrdinalIgnoreCase);

    /// <summary>Registers with a key the server mailed.</summary>
    public ReturnCode Register(string email, string registrationKey)
    {
        if (!IsKeyValid(registrationKey, email))
            return ReturnCode.Failed;
        Directory.CreateDirectory(_registrationFolder);
        File.WriteAllText(KeyFile(email), registrationKey.Trim());
        RegisterEvent?.Invoke(true);
        return ReturnCode.Ok;
    }

    private record ServerAnswer(string Result, string Key);

    /// <summary>
    /// Asks the registration server to register <paramref name="email"/>: it answers with a key
    /// (registered), with "mail" (a key is mailed, to be entered), or refuses.
    /// </summary>
    public async Task<ReturnCode> Register(string email)
    {
        try
        {
            using var response = await _http.PostAsJsonAsync(_serverUrl, new { ApplicationId = _applicationId, Version = _version, Email = email });
            if (!response.IsSuccessStatusCode)
                return ReturnCode.Failed;
            var answer = await response.Content.ReadFromJsonAsync<ServerAnswer>();
            if (answer?.Result == "mail")
                return ReturnCode.InputKey;
            return answer?.Key != null ? Register(email, answer.Key) : ReturnCode.Failed;
        }
        catch (Exception ex) when (ex is HttpRequestException or TaskCanceledException or System.Text.Json.JsonException or NotSupportedException)
        {
            return ReturnCode.Failed;
        }
    }

    /// <summary>Removes the kept keys of this program.</summary>
    public void Unregister()
    {
        if (Directory.Exists(_registrationFolder))
        {
            foreach (string file in Directory.GetFiles(_registrationFolder, $"{_applicationId}_*.key"))
                File.Delete(file);
        }
        RegisterEvent?.Invoke(false);
    }
}

using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace P1AppRegistration;

/// <summary>
/// Reads registration keys: "content.signature", both base64, the content naming the key, program,
/// version, e-mail and expiry, the signature made by the registration server. A key is valid only
/// when the signature holds and it has not expired.
/// </summary>
public class RegistrationKeyValidator
{
    // The registration server's public key; only the server holds the private key that signs keys.
    private const string ServerPublicKey =
        "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEZAwYY4L0XZZx2Glpm3qM0xNWjSMiiqIPMpqfxVPfhN214gRQ6oPH3o6+3Kv49fFpROYtTtsCSYxfZlUf33RFeg==";

    private class KeyContent
    {
        public string KeyId { get; set; }
        public string ApplicationId { get; set; }
        public string Version { get; set; }
        public string Email { get; set; }
        public DateTime? Expires { get; set; }
    }

    /// <summary>
    /// True where <paramref name="registrationKey"/> is a valid key; its fields are given wherever
    /// its signature holds, so an expired key still tells its expiry date.
    /// </summary>
    public bool GetRegistrationKeyInfo(string registrationKey, out string keyId, out string applicationId, out string version,
        out string email, out DateTime? expireDate)
    {
        keyId = applicationId = version = email = null;
        expireDate = null;
        string[] parts = (registrationKey ?? string.Empty).Trim().Split('.');
        if (parts.Length != 2)
            return false;
        try
        {
            byte[] content = Convert.FromBase64String(parts[0]);
            using var key = ECDsa.Create();
            key.ImportSubjectPublicKeyInfo(Convert.FromBase64String(ServerPublicKey), out _);
            if (!key.VerifyData(content, Convert.FromBase64String(parts[1]), HashAlgorithmName.SHA256))
                return false;
            var info = JsonSerializer.Deserialize<KeyContent>(Encoding.UTF8.GetString(content));
            keyId = info.KeyId;
            applicationId = info.ApplicationId;
            version = info.Version;
            email = info.Email;
            expireDate = info.Expires;
            return !(info.Expires < DateTime.UtcNow);
        }
        catch (Exception ex) when (ex is FormatException or JsonException or CryptographicException)
        {
            return false;
        }
    }
}

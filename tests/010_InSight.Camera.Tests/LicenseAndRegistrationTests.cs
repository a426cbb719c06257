/*
 * Checks that the license manager reports no feature when there is no license, and refuses a
 * license signed by a key other than the vendor's without writing anything. It also checks that a
 * transfer fails without a license. Registration must fail both when the server answers 403 and
 * when it is given a key with a made-up signature. Each license test points
 * LicenseManager.LicenseFolder at an empty temporary folder.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using P1AppRegistration;
using P1License;

namespace InSight.Camera.Tests;

public class LicenseTests
{
    [Fact]
    public void WithoutALicenseNoFeatureIsAvailable()
    {
        using var folder = new TempFolder();
        LicenseManager.LicenseFolder = folder.Path;

        Assert.False(LicenseManager.IsFeatureAvailable(LicenseManager.Feature.InSight));
        Assert.Null(LicenseManager.GetFeatureExpirationDate(LicenseManager.Feature.InSight));
        Assert.Equal("None", LicenseManager.GetFeatureType(LicenseManager.Feature.InSight));
    }

    [Fact]
    public void ALicenseNotSignedByTheVendorIsRefused()
    {
        using var folder = new TempFolder();
        LicenseManager.LicenseFolder = folder.Path;
        // The fingerprint is taken from the license request, so only the signature is wrong.
        string fingerprint = JsonDocument.Parse(LicenseManager.GetLicenseRequest()).RootElement.GetProperty("Fingerprint").GetString();
        string content = JsonSerializer.Serialize(new { Vendor = "P1", Fingerprint = fingerprint, Features = new[] { new { Name = "InSight", Type = "Perpetual" } } });
        using var otherKey = ECDsa.Create();
        // Signed with a freshly created ECDSA key over the UTF-8 content with SHA-256, then packed
        // with the content as base64.
        string forged = JsonSerializer.Serialize(new { Content = content, Signature = Convert.ToBase64String(otherKey.SignData(Encoding.UTF8.GetBytes(content), HashAlgorithmName.SHA256)) });
        string message = "";

        Assert.False(LicenseManager.InstallLicense(forged, ref message));

        Assert.Equal("The license is not signed by the vendor", message);
        Assert.Empty(Directory.GetFiles(folder.Path));
        Assert.False(LicenseManager.IsFeatureAvailable(LicenseManager.Feature.InSight));
    }

    [Fact]
    public void TransferNeedsALicenseOnThisComputer()
    {
        using var folder = new TempFolder();
        LicenseManager.LicenseFolder = folder.Path;
        string message = "";

        Assert.False(LicenseManager.TransferLicense(LicenseManager.GetRecipientInfo(), ref message));
        Assert.Equal("This computer has no license to transfer", message);
    }
}

public class RegistrationTests
{
    [Fact]
    public async Task RegistrationFailsWhenTheServerRefusesAndForgedKeysAreNotTaken()
    {
        using var folder = new TempFolder();
        using var refusingServer = new System.Net.HttpListener();
        // MinPort is 0, so the port falls between 40000 and 49999.
        int port = System.Net.IPEndPoint.MinPort + Random.Shared.Next(40000, 50000);
        refusingServer.Prefixes.Add($"http://127.0.0.1:{port}/");
        refusingServer.Start();
        // Answers exactly one request with 403 and then closes it.
        _ = Task.Run(async () =>
        {
            var context = await refusingServer.GetContextAsync();
            context.Response.StatusCode = 403;
            context.Response.Close();
        });
        var service = new RegistrationService("InSight", "3.2", folder.Path, new Uri($"http://127.0.0.1:{port}/register"));
        // Base64 JSON naming the application, followed by ".AAAA" as its signature part.
        string forgedKey = Convert.ToBase64String(Encoding.UTF8.GetBytes("{\"ApplicationId\":\"InSight\",\"Email\":\"a@b.c\"}")) + ".AAAA";

        Assert.Equal(RegistrationService.ReturnCode.Failed, await service.Register("a@b.c"));
        // The synchronous overload takes the key directly and must reject it.
        Assert.Equal(RegistrationService.ReturnCode.Failed, service.Register("a@b.c", forgedKey));
        Assert.False(service.IsRegistered);
        // Neither attempt leaves a key behind.
        Assert.Empty(service.GetRegistrationKeyList());
    }
}

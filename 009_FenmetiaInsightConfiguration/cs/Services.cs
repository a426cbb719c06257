// Service contracts between the add-in and the License Manager program (part 006), which hosts
// them; this library reaches them through LicenseServiceHelper.
namespace Fenmetia.Insight.Configuration
{
    using System.ServiceModel;

    /// <summary>Keeps the connection credentials of the user's session.</summary>
    [ServiceContract]
    public interface ICredentialsService
    {
        [OperationContract(Name = "GetCredentials")]
        Credentials GetCredentials(int connectionNo);

        [OperationContract(Name = "GetCredentialsPrompt")]
        Credentials GetCredentials(int connectionNo, bool prompt);

        [OperationContract]
        void SetCredentials(int connectionNo, Credentials credentials);

        [OperationContract]
        void SetConnectionFilePath(string path);
    }

    /// <summary>Counts the licences the user's sessions use.</summary>
    [ServiceContract]
    public interface ILicenceService
    {
        [OperationContract]
        void Check(int connectionNo);

        [OperationContract]
        void Terminate();
    }
}

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// A data provider's licence manager (named by DataProvider.LicenseManagerAssembly and
    /// LicenseManagerType): it holds the user's session on the data source and counts the users.
    /// </summary>
    public interface ILicenseManager
    {
        void BeginSession(LicenseSessionInfo sessionInfo);

        void EndSession();

        int GetUserCount();
    }
}

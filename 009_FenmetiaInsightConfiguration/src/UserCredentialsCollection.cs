/*
 * A list of UsernamePassword entries that .NET application settings serialize as XML, as the
 * attribute requests.
 */
using System.Collections.ObjectModel;
using System.Configuration;

namespace Fenmetia.Insight.Configuration
{
    [SettingsSerializeAsAttribute(SettingsSerializeAs.Xml)]
    public class UserCredentialsCollection : Collection<UsernamePassword>
    {
    }
}

/*
 * Holds local user parameters in a dictionary that application settings store as XML, keyed by
 * configuration file, connection number and parameter name joined.
 */
using System.Configuration;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
    [SettingsSerializeAs(SettingsSerializeAs.Xml)]
    public class LocalUserParameterCollection : SerializableDictionary<string, LocalUserParameter>
    {
        public LocalUserParameterCollection()
        {
            //end sub
        }
    }
    //end class
}
//end namespace

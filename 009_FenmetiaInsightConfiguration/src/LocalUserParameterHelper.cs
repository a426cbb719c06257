using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;

namespace Fenmetia.Insight.Configuration
{
    public class LocalUserParameterHelper : LocalSettingsHelper
    {
        /// <remarks></remarks>
        public LocalUserParameterHelper()
            : base()
        {
        }


        /// <summary>Gets the local user parameter.</summary>
        /// <param name="configurationFile">The configuration file the parameter is for.</param>
        /// <param name="connectionNo">The connection no. the parameter is for.</param>
        /// <param name="name">The name of the parameter.</param>
        public static LocalUserParameter GetLocalUserParameter(string configurationFile, Int32 connectionNo, string name)
        {
            UpgradeUserSettings();

            LocalUserParameter localUserParameter = null;
            //moves the parameters saved on the machine to the roaming parameters saved on the network
            var settingXml = Properties1.Settings.Default.LocalUserParameters;

            if (settingXml != null && settingXml.Count > 0)
            {
                foreach (var item in settingXml)
                {
                    Int32 itemConnectionNo;
                    if (Int32.TryParse(item.Value.ConnectionNo, out itemConnectionNo))
                    {
                        AddParameter(item.Value.Path, itemConnectionNo, item.Value.Name, item.Value.Value);
                    }
                }

                Properties1.Settings.Default.LocalUserParameters.Clear();
                Properties1.Settings.Default.Save();
            }
            //end if

            //gets the roaming parameter saved on the network
            settingXml = Properties1.Settings.Default.LocalUserParametersRoaming;

            if (settingXml != null)
            {
                var configurationFileLocal = RegistryManager.ResolveMappedNetworkPath(configurationFile);
                var connectionParmeter = configurationFile + Convert.ToString(connectionNo) + name;
                var connectionParmeterLocal = configurationFileLocal + Convert.ToString(connectionNo) + name;
                if (settingXml.Keys.Contains(connectionParmeter))
                {
                    localUserParameter = settingXml[connectionParmeter];
                }
                else
                {
                    //test to match mapped and unmapped versions of the config file
                    var parameter = settingXml.Where(p => RegistryManager.ResolveMappedNetworkPath(p.Key) == connectionParmeterLocal).FirstOrDefault();
                    localUserParameter = parameter.Value;
                }
            }
            //end if

            return localUserParameter;
        }





        /// <summary>Clears the LocalUserParameters settings.</summary>
        public static void ClearLocalUserParameters()
        {
            UpgradeUserSettings();

            if (Properties1.Settings.Default.LocalUserParameters != null) Properties1.Settings.Default.LocalUserParameters.Clear();
        }





        /// <summary>Adds a local user parameter or changes one that already exists with the same name.</summary>
        /// <param name="configurationFile">The configuration file the parameter is for.</param>
        /// <param name="connectionNo">The connection no. the parameter is for.</param>
        /// <param name="name">The name of the parameter to add.</param>
        /// <param name="value">The value of the parameter to add.</param>
        /// <exception cref="ArgumentNullException">configurationFile or name are null, empty or whitespace.</exception>
        /// <remarks></remarks>
        public static void AddParameter(string configurationFile, Int32 connectionNo, string name, string value)
        {
            if (string.IsNullOrWhiteSpace(configurationFile)) throw new ArgumentNullException("configurationFile");
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentNullException("name");

            var settingXml = Properties1.Settings.Default.LocalUserParametersRoaming;

            //if it doesn't exist, create it
            if (settingXml == null)
            {
                settingXml = new LocalUserParameterCollection();
            }
            //end if

            //build the key for the parameter
            var parameter = configurationFile + Convert.ToString(connectionNo) + name;

            //if it exists, remove it
            if (settingXml.ContainsKey(parameter)) settingXml.Remove(parameter);

            //add the parameter
            settingXml.Add(parameter, new LocalUserParameter(configurationFile, connectionNo.ToString(), name, value));

            //saves the parameter on the network
            Properties1.Settings.Default.LocalUserParametersRoaming = null;
            Properties1.Settings.Default.LocalUserParametersRoaming = settingXml;
        }


    }
    //end class
}
//end namespace

using System;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Fenmetia.Insight.Configuration
{

    public class LicenseServiceHelper
    {
        const string credantialsServiceAddress = "net.pipe://localhost/Credentials";
        const string licenseServiceAddress = "net.pipe://localhost/Licensing";

        #region constructor

        /// <summary>Constructor</summary>
        /// <remarks></remarks>
        private LicenseServiceHelper()
        {
        }

        #endregion

        #region licensing
        /// <summary> Starts the license service so we can connect to it. </summary>
        public static void StartLicenseService()
        {
            StartLicenseService(0);
        }


        /// <summary> Starts the license service so we can connect to it. </summary>
        /// <param name="waitForResponseSeconds"></param>
        public static void StartLicenseService(double waitForResponseSeconds)
        {
            var startTimeUtc = DateTime.UtcNow;

            try
            {
                Process process = Process.Start(RegistryManager.LicenseServicePath, "\"" + RegistryManager.ConfigurationFile + "\"");

                //only wait for a certain amount of time
                while (!(process.HasExited))
                {
                    var currentTime = DateTime.UtcNow;

                    var timeSinceStart = currentTime.Subtract(startTimeUtc);
                    if (timeSinceStart.TotalSeconds >= waitForResponseSeconds)
                    {
                        //waited too long so exit
                        break;
                    }

                    //give the process a moment to become idle or exit
                    if (!process.WaitForInputIdle(1))
                    {
                        process.WaitForExit(1);
                    }
                }

                if ((process.HasExited && process.ExitCode != 0))
                {
                    //if the process exits, make sure it didn't crash
                    throw new InsightException(string.Format(ResourceHelper.GetString("Messages\\Licensing", "Error_Starting_License_Service_At"), RegistryManager.LicenseServicePath));
                }
            }
            catch (Win32Exception ex)
            {
                throw new InsightException(string.Format(ResourceHelper.GetString("Messages\\Licensing", "Error_Starting_License_Service_At") + Environment.NewLine + Environment.NewLine + ex.Message, RegistryManager.LicenseServicePath));
            }
        }


        /// <summary>Returns the WCF channel binding configuration to use to connect to the the license service</summary>
        /// <remarks></remarks>
        private static Binding getChannelBinding()
        {
            var binding = new NetNamedPipeBinding();
            binding.OpenTimeout = TimeSpan.FromMilliseconds(30000);
            binding.SendTimeout = binding.OpenTimeout;

            return binding;
        }


        /// <summary>
        /// connects to the credentials service
        /// </summary>
        public static ICredentialsService ConnectToCredentialsService()
        {
            EndpointAddress endpointAddress = new EndpointAddress(credantialsServiceAddress);

            // A client endpoint named in the host's configuration takes the named pipe's place
            // (as the License Manager's service endpoints do; pipes do not run under Mono).
            ChannelFactory<ICredentialsService> pipeFactory = ConfiguredFactory<ICredentialsService>() ?? new ChannelFactory<ICredentialsService>(getChannelBinding(), endpointAddress);

            return pipeFactory.CreateChannel();
        }


        /// <summary>
        /// Connects to the license service
        /// </summary>
        public static ILicenceService ConnectToLicenseService()
        {
            EndpointAddress endpointAddress = new EndpointAddress(licenseServiceAddress);

            ChannelFactory<ILicenceService> pipeFactory = ConfiguredFactory<ILicenceService>() ?? new ChannelFactory<ILicenceService>(getChannelBinding(), endpointAddress);

            return pipeFactory.CreateChannel();
        }

        /// <summary>The factory of the client endpoint the configuration names for the contract, or null where it names none.</summary>
        private static ChannelFactory<T> ConfiguredFactory<T>()
        {
            try
            {
                return new ChannelFactory<T>("*");
            }
            catch (InvalidOperationException)
            {
                return null;
            }
            catch (System.Configuration.ConfigurationException)
            {
                return null;
            }
        }



        #endregion


    }
}

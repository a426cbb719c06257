using System.Windows.Forms;

namespace Fenmetia.Insight.Configuration
{ 
    public class LocalSettingsHelper
    {
        static bool _needsUpgrade = true;

        #region Constructors

        /// <summary>
        ///    Constructor
        /// </summary>
        /// <remarks></remarks>
        public LocalSettingsHelper() : base()
        {
        }

        #endregion




        static public string UserSettingDescription
        {
            get { return ResourceHelper.GetString("InsightStrings", "User_Settings_Description"); }
        }





        /// <summary>
        /// Reloads the user settings.
        /// </summary>
        static public void RefreshUserSettings()
        {
            Properties1.Settings.Default.Reload();
        }
        




        /// <summary>
        /// Saves the user settings settings
        /// </summary>
        static public void SaveUserSettings()
        {
            Properties1.Settings.Default.Save();
        }
        




        /// <summary>
        /// Upgrades the user settings from a previous version when an upgrade is pending.
        /// </summary>
        protected static void UpgradeUserSettings()
        {
            if (Properties1.Settings.Default.UpgradeUserSettingsRoaming)
            {
                Properties1.Settings.Default.Upgrade();
                Properties1.Settings.Default.UpgradeUserSettings = false;
                Properties1.Settings.Default.UpgradeUserSettingsRoaming = false;
                Properties1.Settings.Default.Save();
            }
        }
    }
}

/*
 * Builds the content of the About page: a WPF view that only loads its XAML, and a view model that
 * fills its bound text when constructed. The constructor first stores the program options, then
 * composes Info (program version, SDK versions, CUDA status) and then loads credits from a text
 * file next to the executable. The credits text is cut at underscores into a list of items that
 * alternate between plain text and links. The view model can copy the joined credit text to the
 * clipboard and open a clicked link through the shell.
 */
using Caliburn.Micro;

using P1.CameraSdk;

using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1Infrastructure.Utils;

using P1WindowsFoundation.KeyboardManager;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;

namespace InSight.UiMain.UiAboutView
{
    /// <summary>
    /// Interaction logic for AboutView.xaml
    /// </summary>
    public partial class AboutView : UserControl
    {
        #region CTOR, etc.
        public AboutView()
        {
            InitializeComponent();
        }
        #endregion
    }

    /// <summary>
    /// Derives from MainWindowContents and passes null as its second base argument; every bound
    /// value is computed once in the constructor.
    /// </summary>
    internal class AboutViewModel : MainWindowContents
    {
        private ProgramOptions _programOptions;

        #region Properties
        public ObservableCollection<CreditItem> LinkText { get; private set; } = new ObservableCollection<CreditItem>();
        public string CreditsHeadline { get; private set; } = Strings.Lookup("Generic", "Credits Information:");

        /// <summary>
        /// Matches each maximal run of characters other than '_', so the underscores act only as
        /// separators and never appear in a credit item.
        /// </summary>
        private Regex _regex = new Regex(@"([^_]+)", RegexOptions.Compiled);
        #endregion Properties

        #region CTOR, etc.
        public AboutViewModel(string title, Action<string, List<KeyList>> addLocalKeys, Action<string> removeLocalKeys, ApplicationVersion version, ProgramOptions programOptions) :
            base(title, null, addLocalKeys, removeLocalKeys)
        {
            // Must be assigned before ShowAboutInfo, which reads EnableCameraSupport from it.
            _programOptions = programOptions;
            InSightEdition = string.Format(Strings.Lookup("Generic", "{0} - {1}"), programOptions.ProgramName, programOptions.EditionName);
            ShowAboutInfo(version);
            ShowCreditsInfo();
        }

        /// <summary>
        /// Writes the multi-line Info text; the line about camera support appears only when camera
        /// support is enabled, while the image SDK line and one CUDA line always appear.
        /// </summary>
        private void ShowAboutInfo(ApplicationVersion version)
        {
            string sdkVersion = version.copyright;
            string versionString = string.Format("{0}.{1} {2}", version.major, version.minor, version.releaseType);
            string buildString = string.Format("{0}", version.build);

            var imageSdkVersion = P1.ImageSdk.Sdk.GetVersion();
            // A major version of 0 makes the SDK show its build hash prefixed with '#' instead of
            // a Major.Minor.Build number; the camera SDK below follows the same rule.
            var imageSdk = imageSdkVersion.Major == 0 ? "#" + P1.ImageSdk.Sdk.GetBuildHash() : $"{imageSdkVersion.Major}.{imageSdkVersion.Minor}.{imageSdkVersion.Build}";
            // cudaInfo is printed in both branches, so the reason CUDA is unavailable is shown
            // too.
            bool supportsCuda = P1.ImageSdk.Sdk.IsCudaSupported(out var cudaInfo);

            var cameraSdkVersion = P1.CameraSdk.Sdk.Get.GetVersion();
            var cameraSdk = cameraSdkVersion.Major == 0 ? "#" + P1.CameraSdk.Sdk.Get.GetBuildHash() : $"{cameraSdkVersion.Major}.{cameraSdkVersion.Minor}.{cameraSdkVersion.Build}";

            StringBuilder sb = new StringBuilder();
            sb.AppendLine($"Version: {versionString} Build: {buildString} {sdkVersion}");
            if (_programOptions.EnableCameraSupport)
            {
                sb.AppendLine();
                sb.AppendLine($"CameraSDK - {cameraSdk}");
            }
            sb.AppendLine();
            sb.AppendLine($"ImageSDK - {imageSdk}");
            if (supportsCuda)
            {
                sb.AppendLine($"Cuda supported: {cudaInfo}");
            }
            else
            {
                sb.AppendLine($"Cuda not supported: {cudaInfo}");
            }


            Info = sb.ToString();
        }

        /// <summary>
        /// Reads Credits.txt from the application base directory and fills LinkText; a missing file
        /// or a read error leaves the list empty and is only logged.
        /// </summary>
        private void ShowCreditsInfo()
        {
            try
            {
                var filePath = (AppDomain.CurrentDomain.BaseDirectory ?? ".") + @"Credits.txt";

                // Replaces the collection instead of clearing it, so the view must be told about
                // the new instance at the end of the method.
                LinkText = new ObservableCollection<CreditItem>();
                string text;

                int i = 0;
                if (File.Exists(filePath))
                {
                    text = File.ReadAllText(filePath);

                    foreach (Match match in _regex.Matches(text))
                    {
                        // Items alternate by position: even indexes are plain text and odd indexes
                        // are links. For example "See _Project_ docs" yields "See " (text),
                        // "Project" (link), " docs" (text).
                        LinkText.Add(new CreditItem { Text = match.Value, IsLink = i % 2 != 0 });
                        ++i;
                    }
                }
                else
                {
                    text = "Could not find credits file";
                    
                    Logger.LogInformation("{0} with name {1}", text, filePath);
                }

            }
            catch(Exception ex)
            {
                // Drops any items added before the failure, so a partly parsed file never shows.
                LinkText.Clear();
                Logger.LogWarning("Could not get credits. " + ex.Message);
            }

            // LinkText has a private auto-setter that raises no change event, so this notification
            // is what makes the view rebind to the replaced collection.
            NotifyOfPropertyChange(nameof(LinkText));
        }
        #endregion

        /// <summary>
        /// Joins all item texts with nothing between them, so the clipboard holds the credits
        /// without the underscore separators.
        /// </summary>
        public void OnCopyText()
        {
            string text = "";
            foreach (var item in LinkText)
            {
                text += item.Text;
            }
            System.Windows.Clipboard.SetText(text);
        }
        /// <summary>
        /// Expects the clicked element to be a TextBlock whose text is a path or URL the shell can
        /// open; a failure to start it is logged, not thrown.
        /// </summary>
        public void GoToUrl(object sender)
        {
            var link = (sender as TextBlock).Text;

            try
            {
                System.Diagnostics.Process.Start(new ProcessStartInfo
                {
                    FileName = link,
                    UseShellExecute = true // Required for .NET Core / .NET 5+
                });
            }
            catch (Exception e)
            {
                Logger.LogInformation("URL did not work. " + e.Message);
            }
        }

        #region Properties
        private string _info;

        public string Info
        {
            get
            {
                return _info;
            }
            set
            {
                Set(ref _info, value);
            }
        }
        #endregion Properties

        public string InSightEdition { get; private set; }

        public string ImageSdkInfo { get; private set; }

        /// <summary>
        /// Plain data for one credit fragment; its properties raise no change events because items
        /// are created once and not edited.
        /// </summary>
        public class CreditItem : PropertyChangedBase
        {
            #region CTOR, etc.
            public string Text { get; set; }
            public bool IsLink { get; set; }
            #endregion
        }
    }
}

/*
 * Runs a license dialog window. It asks LicenseManager about each license feature, writes a text
 * summary into LicenseInfo, and turns on either the "from other PC" buttons or the transfer button
 * depending on whether any feature is active. The button handlers save request files through save
 * dialogs, or read license files through open dialogs and pass their text to LicenseManager to
 * install or transfer. They report the result through LicenseInfo or the LinkText list. A window
 * hook, added once the view's native window exists, swallows double-clicks on the title bar. The
 * file also holds an ILogger adapter that forwards to the static Logger.
 */
using Caliburn.Micro;
using P1Infrastructure.Logging;
using P1License;
using P1WindowsFoundation;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Interop;
using Image = System.Drawing.Image;

namespace InSight.UiLicense
{
    /// <summary>
    /// View model behind the license window; the view binds to its properties and calls its public
    /// On... methods as button actions.
    /// </summary>
    class LicenseViewModel : UiWindow
    {
        /// <summary>
        /// Tooltip texts exposed as get-only properties so the view can bind to them.
        /// </summary>
        public string ToolTipLicenseInfo { get; } = "Show license information and what features are enabled";
        public string ToolTipRequestLicense { get; } = "Generate a fingerprint file to be send to Contoso";
        public string ToolTipInstallLicense { get; } = "Install a license file received from Contoso";

        public string ToolTipRequestLicenseOther { get; } = "Generate a fingerprint file to used to transfer license from another PC";
        public string ToolTipGenerateLicenseOther { get; } = "Transfer license to another PC based on a fingerprint file from the other PC\n(Use 'Request From Other PC' on the other PC to generate the fingerprint file)";
        public string ToolTipInstallLicenseOther { get; } = "Install a license file received from another PC";

        /// <summary>
        /// Used in the window title, the feature line, the "no license found" message and the
        /// default request file name.
        /// </summary>
        string _programName;

        /// <summary>
        /// Main text shown to the user; each handler replaces it as a whole, and Set raises the
        /// change notification.
        /// </summary>
        public string LicenseInfo
        {
            get { return _licenseInfo; }
            set { Set(ref _licenseInfo, value); }
        }

        /// <summary>
        /// Plain auto-property with no notification, so every assignment in this class is followed
        /// by an explicit NotifyOfPropertyChange call.
        /// </summary>
        public bool ShowLicenseRequest { get; set; }
        /// <summary>
        /// Null until OnRequestLicense saves a request; it is replaced with a new collection there
        /// and announced by name.
        /// </summary>
        public ObservableCollection<LinkItem> LinkText { get; set; }

        /// <summary>
        /// ShowLicenseInfo sets these three flags together: with no active feature, request and
        /// install from another PC are enabled and transfer is disabled; otherwise it is the
        /// reverse.
        /// </summary>
        public bool IsRequestFromOtherPcEnabled
        {
            get { return _isRequestFromOtherPcEnabled; }
            set { Set(ref _isRequestFromOtherPcEnabled, value); }
        }

        public bool IsTransferToOtherPcEnabled
        {
            get { return _isTransferToOtherPcEnabled; }
            set { Set(ref _isTransferToOtherPcEnabled, value); }
        }

        public bool IsInstallFromOtherPcEnabled
        {
            get { return _isInstallFromOtherPcEnabled; }
            set { Set(ref _isInstallFromOtherPcEnabled, value); }
        }

        /// <summary>
        /// Set from outside this class and checked only by OnTransferToOtherPC; it raises no change
        /// notification.
        /// </summary>
        public bool IsProjectOpen { get; set; }

        private string _licenseInfo;
        private bool _isRequestFromOtherPcEnabled;
        private bool _isTransferToOtherPcEnabled;
        private bool _isInstallFromOtherPcEnabled;

        /// <summary>
        /// Created in OnViewLoaded, so it stays null until the view has loaded.
        /// </summary>
        public TitleBarViewModel TitleBar { get; private set; }

        /// <summary>
        /// The base gets "License" plus the title "&lt;program&gt; License"; ShowLicenseInfo runs
        /// here so the text and button flags are ready before the view binds.
        /// </summary>
        public LicenseViewModel(IPreviewKeyboardHandler keyboardHandler, string programName) : base("License", programName + " License", keyboardHandler)
        {
            _programName = programName;

            P1Infrastructure.Logging.Logger.LogInformation("open license");

            ShowLicenseInfo();
        }

        protected override void OnViewLoaded(object view)
        {
            // The title bar is given OnReturn as its close action; the setter is private and
            // silent, so the change is announced by hand.
            TitleBar = new TitleBarViewModel((UiWindow)this,OnReturn,false, "");
            NotifyOfPropertyChange("TitleBar");

            base.OnViewLoaded(view);

            // Runs after the base call, so the demo title replaces any title the base set.
            if (LicenseManager.IsDemoVendor()) WindowTitle = "Demo License";
        }

        protected override void OnViewAttached(object view, object context)
        {
            base.OnViewAttached(view, context);
            // Disable double click on title bar
            if (view is LicenseView myClass)
            {
                // The hook cannot be added here because the native window handle does not exist
                // until SourceInitialized fires.
                myClass.SourceInitialized += new EventHandler(myClass_SourceInitialized); 

            }
        }

        void myClass_SourceInitialized(object? sender, EventArgs e)
        {
            // Gets the window's native handle and adds WndProc as a message hook on its
            // HwndSource.
            HwndSource.FromHwnd(new WindowInteropHelper(Window).Handle).AddHook(new HwndSourceHook(WndProc));
        }

        /// <summary>
        /// Windows message sent for a left double-click outside the client area, such as on the
        /// title bar.
        /// </summary>
        private int WM_NCLBUTTONDBLCLK => 0x00A3; // From Winuser.h

        IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // Marking the message handled stops the default title-bar double-click action; every
            // other message passes through, and the return value is zero.
            if (msg == WM_NCLBUTTONDBLCLK) handled = true;

            return IntPtr.Zero;
        }

        /// <summary>
        /// Visits every value of the Feature enum and counts the enabled ones, including the
        /// open-source and map-product cases that add no text. Only the InSight case writes a line.
        /// </summary>
        public void ShowLicenseInfo()
        {
            ShowLicenseRequest = false;
            NotifyOfPropertyChange(() => ShowLicenseRequest);

            string features = "";
            int activeFeatures = 0;

            foreach (LicenseManager.Feature fe in Enum.GetValues(typeof(LicenseManager.Feature)))
            {
                bool featureEnabled = LicenseManager.IsFeatureAvailable(fe);

                switch (fe)
                {
                    case LicenseManager.Feature.OpenSource:
                    case LicenseManager.Feature.NotallowOpenSource:
                        {
                            break;
                        }
                    case LicenseManager.Feature.InSightMapProduct:
                    case LicenseManager.Feature.InSightMapProductV3:
                        {
                            break;
                        }
                    case LicenseManager.Feature.InSight:
                        {
                            // A line is added only if the feature is enabled or has an expiry
                            // date; a disabled feature with no date adds nothing.
                            bool includeDetails = false;
                            String expired = LicenseManager.IsFeatureExpired(fe) ? " (expired)" : "";
                            String expires = "";

                            var featureType = LicenseManager.GetFeatureType(fe);
                            var expirationDate = LicenseManager.GetFeatureExpirationDate(fe);
                            if (expirationDate.HasValue)
                            {
                                expires = " Expire Date: " + expirationDate.Value.ToShortDateString();
                                includeDetails = true;
                            }

                            if (featureEnabled)
                                includeDetails = true;

                            if (includeDetails)
                            {
                                // Assigned, not appended, so the "Features:" header appears once,
                                // and only in front of the InSight line.
                                features = "Features:\n";
                                // "version 1.x:" is left-aligned and padded to 32 characters. The
                                // expiry date text and " (expired)" are added only when
                                // LicenseManager reports them.
                                features += $"  {_programName}:    {"version 1.x:",-32} {(featureEnabled ? "Enabled" : "Disabled")}   ({featureType}) {expires} {expired}\n";
                            }
                            break;
                        }
                }

                if (featureEnabled)
                    activeFeatures++;
            }

            // Example: no feature enabled and InSight disabled with no date gives "No <program>
            // license found", two blank lines, then the trailing newline added below.
            if (activeFeatures == 0)
                features = "No " + _programName + " license found\n\n" + features;

            features += "\n";

            LicenseInfo = features;

            // An active license can only be moved away, and a machine without one can only
            // receive.
            if (activeFeatures == 0)
            {
                IsInstallFromOtherPcEnabled = true;
                IsRequestFromOtherPcEnabled = true;
                IsTransferToOtherPcEnabled = false;
            }
            else
            {
                IsInstallFromOtherPcEnabled = false;
                IsRequestFromOtherPcEnabled = false;
                IsTransferToOtherPcEnabled = true;
            }
        }

        public void OnLicenseInfo()
        {
            ShowLicenseInfo();
        }

        public void OnInstallLicense()
        {
            // Accepts three license file types; InstallLicense does the reading and installing.
            InstallLicense("License file (.v2cp)|*.v2cp|License file (.v2c)|*.v2c|License file (.h2h)|*.h2h");
        }

        // Fingerprint Request
        public void OnRequestLicense()
        {
            try
            {
                // Create content for fingerprint file
                var fp = LicenseManager.GetLicenseRequest();
                // A null request is treated as failure: it is logged, shown in LicenseInfo, and no
                // dialog opens.
                if (fp == null)
                {
                    Logger.LogError("Unable to retrieve fingerprint data");
                    LicenseInfo = "Error getting license request data";
                    return;
                }

                using (var sfd = new SaveFileDialog())
                {
                    // Spaces are removed from the program name, so "In Sight" becomes
                    // "InSightLicenseRequest.c2v".
                    sfd.FileName = _programName.Replace(" ", "") + "LicenseRequest";
                    sfd.DefaultExt = "c2v";
                    sfd.Filter = "License request file (.c2v)|*.c2v";

                    var result = sfd.ShowDialog();
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        // Switches the view to request mode before the file is written.
                        ShowLicenseRequest = true;
                        NotifyOfPropertyChange(() => ShowLicenseRequest);

                        var StreamWriter = new StreamWriter(sfd.OpenFile());
                        StreamWriter.Write(fp);
                        StreamWriter.Close();

                        // The three items are the saved path, an instruction, and an address
                        // marked IsLink so the view can make it clickable; GoToUrl opens it and
                        // OnCopyText joins all three.
                        LinkText = new ObservableCollection<LinkItem>
                        {
                            new LinkItem
                            {
                                Text = "Successfully saved the LicenseRequest to File:\n\n\t" + sfd.FileName + "\n\n",
                                IsLink = false
                            },
                            new LinkItem
                            {
                                Text = "Contoso support will handle your request.\nPlease send the c2v file to",
                                IsLink = false
                            },
                            new LinkItem
                            {
                                Text = "license@contoso.example",
                                IsLink = true
                            }
                        };
                        NotifyOfPropertyChange("LinkText");
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any exception from the dialog, LicenseManager or the file write is only logged;
                // LicenseInfo is not updated.
                Logger.LogError("Exception on open license file. " + ex.Message);
            }
        }

        public void OnInstallLicenseFromOtherPc()
        {
            // Narrower filter than OnInstallLicense: only the .h2h and .v2c types.
            InstallLicense("License file (.h2h)|*.h2h|License file (.v2c)|*.v2c");
        }

        /// <summary>
        /// Shared by both install buttons. The whole file is read as text and passed to
        /// LicenseManager.InstallLicense. On success the license is reinitialized and the user is
        /// told to restart. If the dialog is cancelled, nothing changes.
        /// </summary>
        void InstallLicense(string filter)
        {
            try
            {
                using (var ofd = new OpenFileDialog())
                {
                    ofd.Filter = filter;

                    var result = ofd.ShowDialog();
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        ShowLicenseRequest = false;
                        NotifyOfPropertyChange(() => ShowLicenseRequest);

                        string license = File.ReadAllText(ofd.FileName);
                        // Starts empty; whatever LicenseManager hands back through the ref
                        // parameter is shown for both success and failure.
                        string newLicense = new string("");

                        if (LicenseManager.InstallLicense(license, ref newLicense))
                        {
                            LicenseInfo = "License successfully installed\n\n" + newLicense + "\n\nRestart application for the license to take effect";
                            LicenseManager.ReInitialize();
                        }
                        else
                            LicenseInfo = "License installation failed:\n\n" + newLicense;
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError("Exception on open license file. " + ex.Message);
            }
        }

        // Transfer license Request
        public void OnTransferToOtherPC()
        {
            // Sender side of a transfer. It reads the .c2c file that OnRequestFromOtherPC saved on
            // the other PC, gets the transferred license text back from TransferLicense, and saves
            // it as .h2h for OnInstallLicenseFromOtherPc on the recipient.
            try
            {
                // Checked before any dialog opens, so nothing is read or transferred while a
                // project is open.
                if (IsProjectOpen)
                {
                    P1WindowsFoundation.UiMessageBox.PopupMessage.Show(-1, "License", $"Cannot transfer a license while a project is open");
                    return;
                }

                OpenFileDialog ofd = new OpenFileDialog();
                ofd.Filter = "License file (.c2c)|*.c2c";

                var result = ofd.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    string license = File.ReadAllText(ofd.FileName);
                    string newLicense = new string("");

                    if (LicenseManager.TransferLicense(license, ref newLicense))
                        LicenseInfo = "License successfully transferred\n\n" + newLicense;
                    else
                    {
                        LicenseInfo = "License transfer failed:\n\n" + newLicense;
                        // Returning here skips the save dialog, so nothing is written after a
                        // failed transfer.
                        return;
                    }

                    SaveFileDialog sfd = new SaveFileDialog();

                    sfd.FileName = "License";
                    sfd.DefaultExt = "h2h";
                    sfd.Filter = "License file (.h2h)|*.h2h";

                    // If this dialog is cancelled, LicenseInfo keeps the "successfully
                    // transferred" text set above.
                    result = sfd.ShowDialog();
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        var StreamWriter = new StreamWriter(sfd.OpenFile());
                        StreamWriter.Write(newLicense);
                        StreamWriter.Close();
                        string info = string.Format("Successfully saved the LicenseRequest to File:\n\n\t{0}\n\n", sfd.FileName);
                        info += string.Format("Go to Help->License on the PC you want to receive the license, and select\n\n\tInstall From Other PC");

                        LicenseInfo = info;
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError("Exception on open license file. " + ex.Message);
            }
        }

        // Recipient license Request
        public void OnRequestFromOtherPC()
        {
            // Recipient side of a transfer. Unlike OnRequestLicense, an empty string is treated as
            // failure as well as null.
            try
            {
                // Create content for fingerprint file
                var fp = LicenseManager.GetRecipientInfo();
                if (string.IsNullOrEmpty(fp))
                {
                    Logger.LogError("Unable to retrieve fingerprint data");
                    LicenseInfo = "Error getting license request data";
                    return;
                }

                SaveFileDialog sfd = new SaveFileDialog();

                sfd.FileName = "LicenseRequest";
                sfd.DefaultExt = "c2c";
                sfd.Filter = "License request file (.c2c)|*.c2c";

                // The file is saved as .c2c; that is the filter OnTransferToOtherPC opens on the
                // sending PC.
                var result = sfd.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    var StreamWriter = new StreamWriter(sfd.OpenFile());
                    StreamWriter.Write(fp);
                    StreamWriter.Close();
                    string info = string.Format("Successfully saved the License Request to File:\n\n\t{0}\n\n", sfd.FileName);
                    info += string.Format("Go to Help->License on the PC you want to transfer from, and select\n\n\tTransfer To Other PC");

                    LicenseInfo = info;
                    // Reinitialized after writing the file; if the dialog is cancelled, the normal
                    // license summary is shown again instead.
                    LicenseManager.ReInitialize();

                }
                else
                    ShowLicenseInfo();
            }
            catch (System.Exception ex)
            {
                Logger.LogError("Exception on requesting fingerprint file. " + ex.Message);
            }
        }

        /// <summary>
        /// Treats the clicked TextBlock's text as the target; UseShellExecute lets the operating
        /// system pick the handler. A failure is only logged as information.
        /// </summary>
        public void GoToUrl(object sender)
        {
            var textBlock = sender as TextBlock;

            var url = textBlock.Text;
            try
            {
                var sInfo = new ProcessStartInfo(url)
                {
                    UseShellExecute = true,
                };
                System.Diagnostics.Process.Start(sInfo);
            }
            catch (System.Exception ex)
            {
                Logger.LogInformation("URL did not work. " + ex.Message);
            }
        }

        /// <summary>
        /// Joins the Text of every LinkText item in order, with no separators, and puts the result
        /// on the clipboard.
        /// </summary>
        public void OnCopyText()
        {
            string copy = string.Empty;
            foreach (LinkItem link in LinkText)
            {
                copy += link.Text;
            }
            System.Windows.Clipboard.SetText(copy);
        }

        /// <summary>
        /// Opens the view's "PopupMenu" context menu at the mouse pointer, anchored to the sender.
        /// It does nothing if the view is not a FrameworkElement or the resource is not a
        /// ContextMenu.
        /// </summary>
        public void OnPopup(object sender, RoutedEventArgs e)
        {
            if (GetView() is not FrameworkElement customView) return;

            System.Windows.Controls.ContextMenu contextMenu = customView.FindResource("PopupMenu") as System.Windows.Controls.ContextMenu;
            if (contextMenu != null)
            {
                contextMenu.PlacementTarget = sender as UIElement;
                contextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
                contextMenu.IsOpen = true;
            }
        }

        /// <summary>
        /// Used as the title bar's close action; it asks Caliburn to close this window.
        /// </summary>
        public void OnReturn()
        {
            TryCloseAsync();
        }

        /// <summary>
        /// Adds nothing; it only calls the base initialization.
        /// </summary>
        protected override Task OnInitializedAsync(CancellationToken cancellationToken)
        {
            return base.OnInitializedAsync(cancellationToken);
        }

        public EventHandler SourceInitialized { get; }

        /// <summary>
        /// One piece of the request message; IsLink marks the part the view should show as
        /// clickable. Both properties raise no change notification and are set only when
        /// OnRequestLicense creates the items.
        /// </summary>
        public class LinkItem : PropertyChangedBase
        {
            public string Text { get; set; }
            public bool IsLink { get; set; }
        }
    }

    /// <summary>
    /// Lets the license library log through the application's static Logger; each method passes its
    /// arguments on unchanged to the matching Logger overload.
    /// </summary>
    class P1LicenseLogger : ILogger
    {
        public void LogError(Exception exception, string message, params object[] args)
        {
            Logger.LogError(exception, message, args);
        }

        public void LogError(string message, params object[] args)
        {
            Logger.LogError(message, args);
        }

        public void LogInformation(string message, params object[] args)
        {
            Logger.LogInformation(message, args);
        }

        public void LogDebug(string message, params object[] args)
        {
            Logger.LogDebug(message, args);
        }

        public void LogWarning(string message, params object[] args)
        {
            Logger.LogWarning(message, args);
        }

        public void LogDebug(Exception exception, string message, object[] args)
        {
            Logger.LogDebug(exception, message, args);
        }
    }
}

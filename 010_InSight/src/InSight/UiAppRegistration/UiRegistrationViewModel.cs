using System;
using System.Diagnostics;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using Caliburn.Micro;
using P1AppRegistration;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.Window;



namespace InSight.UiAppRegistration
{
    public class UiRegistrationViewModel : PropertyChangedBase
    {
        #region constructors

        public UiRegistrationViewModel(RegistrationService registrationService)
        {
            _registrationService = registrationService;
            _registrationData = registrationService.RegistrationInfoAsText;
            Email = registrationService.Email;

            ConsentOkText0 = "In order to use this application, you need to register it with IxdeVik using your email.";
            ConsentOkText1 = "We handle any user data according to our ";
            ConsentOkText2 = "Privacy Policy";
            ConsentLinkText0 = "In order to use this application, you need to register it with IxdeVik using your email.";
            ConsentLinkText1 = "Please review our ";
            ConsentLinkText2 = "Privacy Policy";
            ConsentLinkText3 = " and confirm your consent.";
            ConsentText = "I consent to the handling of my personal data as described in the Privacy Policy.";

            var sb = new StringBuilder();
            sb.AppendLine();
            sb.AppendLine("The registration requires an internet connection. Once registered, the application no longer requires the ");
            sb.AppendLine("internet connection.");
            sb.AppendLine();
            sb.AppendLine("The registration key will usually be saved automatically by the program, but it may be sent to you via the");
            sb.AppendLine("supplied email, in which case you must copy it from the email and paste it into the key field below.");
            sb.AppendLine();
            sb.AppendLine("If the registration fails, you will be able to continue using the program, but next time you open it,");
            sb.AppendLine("the program will ask you to register again");
            sb.AppendLine();
            sb.Append("You can open this dialog again using the menu:    Help › Registration...");
            HelpText = sb.ToString();

            if (_registrationService.IsRegistered)
            {
                Info = "Application is registered";
                if (_registrationService.ExpiryDate.HasValue)
                    Info += $". Expires on {_registrationService.ExpiryDate:d}";
                _shouldTerminate = false;
                CloseButtonText = "Close";
                IsCloseVisible = true;
                IsUnregisterVisible = true;
                IsRegisterButtonEnabled = true;
                IsConsentVisible = false;
            }
            else
            {
                _shouldTerminate = true;
                CloseButtonText = "Cancel";
                IsCloseVisible = true;
                IsUnregisterVisible = false;
                IsConsentVisible = true;
                IsRegisterButtonEnabled = false;
            }

            _closeTimer.Tick += CloseTimerOnTick;
            _closeTimer.Interval = TimeSpan.FromSeconds(1);
            
            _nagTimer.Tick += NagTimerOnTick;
            _nagTimer.Interval = TimeSpan.FromSeconds(1);
        }
        #endregion

        #region methods
        private void CloseTimerOnTick(object? sender, EventArgs e)
        {
            _closeTimeSeconds--;
            if (_closeTimeSeconds == 0)
            {
                _closeTimer.Stop();
                OnClose();
            }
            else
            {
                Info = $"{_infoText}.  Dialog closes in {_closeTimeSeconds} sec.";
            }
        }

        public void OnClose()
        {
            OnCloseAction?.Invoke(_shouldTerminate);
        }

        public async void OnRegister()
        {
            if (_isRegistrationInProgress)
                return; 
            _isRegistrationInProgress = true;
            IsCloseEnabled = false;

            if (IsValid == false)
            {
                Info = "Email or registration key is not valid";
                return;
            }
            UiBusyCursor? cursor = new UiBusyCursor();
            Info = "Registration in progress. It may take up to a couple of minutes";
            _nagTimeSeconds = 15;
            _nagTimer.Start();
            RegistrationService.ReturnCode returnCode;
            if (UseKey)
            {
                returnCode = _registrationService.Register(_email!, _registrationKey!);
            }
            else
            {
                returnCode = await _registrationService.Register(_email!);
            }

            switch (returnCode)
            {
                case RegistrationService.ReturnCode.Ok:
                    _closeTimeSeconds = 3;
                    _closeTimer.Start();
                    _infoText = "Registration successfully completed";
                    Info = $"{_infoText}.  Dialog closes in {_closeTimeSeconds} sec.";
                    IsUnregisterVisible = true;
                    CloseButtonText = "Close";
                    IsCloseVisible = true;
                    IsCloseEnabled = true;
                    break;
                case RegistrationService.ReturnCode.InputKey:
                    Info = "Registration key will be sent by mail to " + _email;
                    UseKey = true;
                    CloseButtonText = "Cancel";
                    IsCloseVisible = true;
                    IsCloseEnabled = true;
                    break;
                case RegistrationService.ReturnCode.Failed:
                default:
                    if (!_nagTimer.IsEnabled)
                    {
                        Info = "Registration Failed";
                        IsCloseEnabled = true;
                    }

                    IsUnregisterVisible = false;
                    break;
            }

            if (ShowRegistrations)
                OnListRegistrations();
            _shouldTerminate = false;
            _isRegistrationInProgress = false;
            cursor?.Dispose();
        }

        private void NagTimerOnTick(object? sender, EventArgs e)
        {
            _nagTimeSeconds--;
            if (_nagTimeSeconds > 0)
                return;
            _nagTimer.Stop();
            if (_isRegistrationInProgress)
                return;
            Info = "Registration Failed";
            IsCloseEnabled = true;
        }
        
        public void OnUnregister()
        {
            if (_isRegistrationInProgress)
                return; 
            _closeTimer.Stop();

            _registrationService.Unregister();
            Info = "Registration deleted.";
            IsUnregisterVisible = false;
            IsConsentVisible = true;
            IsRegisterButtonEnabled = Consent && IsValid;
            if (ShowRegistrations)
                OnListRegistrations();
        }

        public void OnListRegistrations()
        {
            if (_closeTimer.IsEnabled)
            {
                Info = _infoText;
                _closeTimer.Stop();
            }
            var list = _registrationService.GetRegistrationKeyList();
            RegistrationList.Clear();
            RegistrationInfo info;
            var ok = false;
            string? applicationId = default;
            string? version = default;
            string? email = default;
            DateTime? expireDate = default;
            foreach (var registrationKey in list)
            {
                info = new RegistrationInfo();
                ok = _registrationService.RegistrationKeyValidator.GetRegistrationKeyInfo(registrationKey, out _, out applicationId, out version, out email, out expireDate);
                if (ok)
                {
                    info.ApplicationId = applicationId;
                    info.Version = version;
                    info.Email = email;
                    if (expireDate != null)
                        info.ExpiryDate = $"{expireDate:d}";
                }
                else if (expireDate.HasValue)
                {
                    info.ApplicationId = $"Registration expired on {expireDate:s}";
                }
                else
                {
                    info.ApplicationId = "Illegal registration";
                }
                RegistrationList.Add(info);
            }
            if (RegistrationList.Count == 0)
                RegistrationsText = "No registrations";
            else
                RegistrationsText = string.Empty;
            
            ShowRegistrations = true;
        }

        private bool Validate()
        {
            if (_enterKey)
            {
                if (string.IsNullOrEmpty(_registrationKey) == false)
                {
                    IsValid = _registrationService.IsKeyValid(_registrationKey, _email);
                }
                else
                {
                    IsValid = false;
                }
            }
            else //(_enterKey == false)
            {
                if (string.IsNullOrEmpty(_email))
                {
                    IsValid = false;
                }
                else if (_email.Contains("@") == false)
                {
                    IsValid = false;
                }
                else
                {
                    IsValid = true;
                }
            }

            return IsValid;
        }

        private void OnViewLoaded()
        {
            if (_windowViewModel == null)
                return;
            if (_windowViewModel.TitleBar == null)
                return;

            _windowViewModel.TitleBar.CloseButtonVisibility = Visibility.Hidden;
#if !AVALONIA
            _windowViewModel.Window.SizeToContent = SizeToContent.WidthAndHeight;
#endif
        }

        public void GoToUrl(object sender)
        {
            string url = "https://www.ixdevik.example/legal/privacy-policy/";
            try
            {
                var psi = new ProcessStartInfo
                {
                    FileName = url,
                    UseShellExecute = true,
                };
                System.Diagnostics.Process.Start(psi);
            } catch (Exception ex)
            {
                Logger.LogInformation("URL did not work. " + ex.Message);
                string message = "Unable to open link " + url + ".\nPlease find the updated privacy policy on the IxdeVik web site,\nwww.ixdevik.example";
                PopupMessage.Show(-1, "Application Registration", message, null, false);
            };
        }

        public void TextBoxEnterUpdate(ActionExecutionContext context)
        {
            if(!(context.EventArgs is KeyEventArgs keyEventArgs))
                return;

            if (!(context.Source is TextBox textBox))
                return;

            var property = TextBox.TextProperty;
            var binding = BindingOperations.GetBindingExpression(textBox, property);
            binding?.UpdateSource();
        }
        #endregion

        #region properties
        public string Info
        {
            get => _info;
            set => Set(ref _info, value);
        }

        public string? Email
        {
            get => _email;
            set
            {
                Set(ref _email, value);
                Validate();
            }
        }

        public string? RegistrationKey
        {
            get => _registrationKey;
            set
            {
                Set(ref _registrationKey, value);
                Validate();
            } 
        }

        public bool UseKey
        {
            get => _enterKey;
            set
            {
                Set(ref _enterKey, value);
                Validate();
            }
        }

        public bool IsValid
        {
            get => _isValid;
            set
            {
                Set(ref _isValid, value);
                IsRegisterButtonEnabled = _isValid && Consent;
            }
        }

        public bool IsCloseVisible
        {
            get => _isCloseVisible;
            set => Set(ref _isCloseVisible, value);
        }

        public bool IsUnregisterVisible
        {
            get => _isUnregisterVisible;
            set => Set(ref _isUnregisterVisible, value);
        }

        public bool IsListRegistrationsVisible
        {
            get => _isListRegistrationsVisible;
            set => Set(ref _isListRegistrationsVisible, value);
        }

        public string? RegistrationsText
        {
            get => _registrationsText; 
            set => Set(ref _registrationsText, value);
        }

        public BindableCollection<RegistrationInfo> RegistrationList { get; } = new BindableCollection<RegistrationInfo>();
        public bool ShowRegistrations
        {
            get => _showRegistrations;
            set => Set(ref _showRegistrations, value);
        }

        public bool ShowAllRegistrations
        {
            // ReSharper disable once UnusedMember.Global
            get => _showRegistrations;
            set
            {
                if (value == true)
                    OnListRegistrations();
                else
                    ShowRegistrations = false;
            }

        }
        public string HelpText
        {
            get => _helpText;
            set => Set(ref _helpText, value);
        }

        public string ConsentLinkText0 { get; }
        public string ConsentLinkText1 { get; }
        public string ConsentLinkText2 { get; }
        public string ConsentLinkText3 { get; }
        public string ConsentText { get; }
        public string ConsentOkText0 { get; }
        public string ConsentOkText1 { get; }
        public string ConsentOkText2 { get; }

        public bool Consent
        {
            get => _consent;
            set
            {
                Set(ref _consent, value);
                IsRegisterButtonEnabled = _consent && IsValid;
            }
        }

        public bool IsConsentVisible
        {
            get => _isConsentVisible;
            set => Set(ref _isConsentVisible, value);
        }

        public bool IsRegisterButtonEnabled
        {
            get => _isRegisterButtonEnabled;
            set => Set(ref _isRegisterButtonEnabled, value);
        }

        public UiWindowViewModel? WindowViewModel
        {
            get => _windowViewModel;
            set
            {
                _windowViewModel = value;
                if (value != null)
                    value.OnLoadedEvent += OnViewLoaded;
            }
        }

        public bool IsCloseEnabled
        {
            get => _isCloseEnabled;
            set => Set(ref _isCloseEnabled, value);
        }

        public string CloseButtonText
        {
            get => _closeButtonText;
            set => Set(ref _closeButtonText, value);
        }

        public string ConsentButtonText
        {
            get => "I consent to the handling of my personal data as described in the Privacy Policy";
        }
        #endregion

        #region events

        public event Action<bool>? OnCloseAction;

        #endregion

        #region fields

        private readonly RegistrationService _registrationService;
        private UiWindowViewModel? _windowViewModel;
        private string? _email;
        private string? _registrationKey;
        private bool _enterKey;
        private bool _isValid;
        private bool _isCloseVisible;
        private bool _isUnregisterVisible;
        private bool _isListRegistrationsVisible;
        private bool _isRegisterButtonEnabled;
        private string? _registrationData;
        private bool _showRegistrations;
        private bool _shouldTerminate;
        private string? _infoText;
        private bool _isRegistrationInProgress;
        private bool _consent;
        private string _info = "Application is not registered";
        private bool _isCloseEnabled = true;
        private string? _registrationsText = string.Empty;
        private string _consentText = string.Empty;
        private string _helpText = string.Empty;
        private string _closeButtonText = "Cancel";
        private readonly DispatcherTimer _closeTimer = new DispatcherTimer();
        private readonly DispatcherTimer _nagTimer = new DispatcherTimer();
        private int _closeTimeSeconds = 3;
        private int _nagTimeSeconds = 5;
        private bool _isConsentVisible = true;

        #endregion
    }
}

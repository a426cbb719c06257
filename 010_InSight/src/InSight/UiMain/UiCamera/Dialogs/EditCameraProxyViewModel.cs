/*
 * Backs a dialog that collects a host name and an IP address and hands the filled-in NetworkCamera
 * to a caller-supplied callback on OK. Each text setter clears the error and raises a change for
 * EnableOK, so the bound view reads it again and thereby reruns Validate. Validate checks both
 * fields with the hostname and full IP rules, copies each passing value into NetworkCamera, and
 * sets the per-field flags and ErrorText. OnOk runs the same check once more before closing.
 */
using System;
using System.Linq;
using System.Windows.Controls;

using Caliburn.Micro;


using P1Infrastructure.Localization;

namespace InSight.UiMain.UiCamera.Dialogs;

internal class EditCameraProxyViewModel : Screen
{
    private string _windowTitle = "";
    private string? _hostName;
    private string? _ipAddress;
    private bool _isIpAddressValid = true;
    private bool _isNameValid = true;
    private string? _errorText;
    private Action<NetworkCamera> _onOk;

    public EditCameraProxyViewModel(NetworkCamera networkCamera, Action<NetworkCamera> onOk)
    {
        // Stored as a lookup key; the WindowTitle getter localizes it through the Camera string
        // table on every read.
        WindowTitle = "Add Network Camera";
        NetworkCamera = networkCamera;
        _onOk = onOk;
    }

    public NetworkCamera NetworkCamera { get; }

    public string WindowTitle { get => Strings.Lookup("Camera", _windowTitle); set => Set(ref _windowTitle, value); }
    public string OkText { get => Strings.Lookup("Camera", "OK"); }
    public string CancelText { get => Strings.Lookup("Camera", "Cancel"); }
    public string? IpAddress
    {
        get => _ipAddress;
        set
        {
            ErrorText = "";
            Set(ref _ipAddress, value);
            NotifyOfPropertyChange(nameof(EnableOK));
        }
    }
    public string? HostName
    {
        get => _hostName;
        set
        {
            ErrorText = "";
            Set(ref _hostName, value);
            NotifyOfPropertyChange(nameof(EnableOK));
        }
    }

    public bool IsValid { get => Validate(); }

    public bool IsNameValid
    {
        get => _isNameValid;
        set => Set(ref _isNameValid, value);
    }

    public bool IsIpAddressValid
    {
        get => _isIpAddressValid;
        set => Set(ref _isIpAddressValid, value);
    }

    /// <summary>
    /// The empty string passes through as is; any other stored text, including rule messages, is
    /// used as a key into the Camera table.
    /// </summary>
    public string? ErrorText { get => _errorText == "" ? _errorText : Strings.Lookup("Camera", _errorText); set => Set(ref _errorText, value); }

    public bool EnableOK
    {
        get => Validate();
    }

    public void OnCancel()
    {
        TryCloseAsync();
    }

    public void OnOk()
    {
        if (Validate())
        {
            // Closing is started without awaiting, then the callback receives the same
            // NetworkCamera instance whose fields were just filled.
            TryCloseAsync();
            _onOk.Invoke(NetworkCamera);
        }
    }

    /// <summary>
    /// Returns true only when both fields pass, and it writes state too, so every read of EnableOK
    /// or IsValid can change ErrorText, the flags and NetworkCamera.
    /// </summary>
    private bool Validate()
    {
        var isValid = true;
        ErrorText = "";
        if (NetworkCamera is not null)
        {
            var hostnameRule = new HostnameValidationRule();
            var result = hostnameRule.Validate(_hostName, System.Globalization.CultureInfo.CurrentCulture);
            if (result == ValidationResult.ValidResult)
            {
                NetworkCamera.Name = _hostName;
                IsNameValid = true;
            }
            else
            {
                // An empty field is not marked wrong in the view but still makes the result false,
                // so OK stays disabled until both fields are filled.
                if (string.IsNullOrEmpty(_hostName))
                {
                    IsNameValid = true;
                }
                else
                {
                    IsNameValid = false;
                    ErrorText = result.ErrorContent.ToString();
                }

                isValid = false;
            }

            var ipAddressRule = new IpAddressFullValidationRule();
            result = ipAddressRule.Validate(_ipAddress, System.Globalization.CultureInfo.CurrentCulture);
            if (result == ValidationResult.ValidResult)
            {
                NetworkCamera.IpAddress = _ipAddress;
                IsIpAddressValid = true;
            }
            else
            {
                if (string.IsNullOrEmpty(_ipAddress))
                {
                    IsIpAddressValid = true;
                }
                else
                {
                    IsIpAddressValid = false;
                    // When both fields fail, this IP message overwrites the hostname one, so only
                    // one error is shown.
                    ErrorText = result.ErrorContent.ToString();
                }

                isValid = false;
            }
        }
        else
        {
            ErrorText = "No CameraProxy";
            isValid = false;
        }

        return isValid;
    }
}

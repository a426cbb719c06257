/*
 * Wraps one camera property, identified by its numeric id, and caches the camera's latest
 * PropertySpec for it. ReadProperty fetches the spec, marks it valid once a value is present, lets
 * subclasses react through SpecificationIsUpdated and raises change notifications for the derived
 * state properties. WriteProperty stores a new value in the cached spec and sends it to the
 * camera. It then informs subclasses and any subscribers registered with SubscribeValueChanges,
 * and a failed write re-reads the spec. While no valid spec has been read, each derived getter
 * falls back to a fixed default.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using Caliburn.Micro;
using P1.CameraSdk;
using P1Infrastructure.Logging;

namespace InSight.UiMain.UiCamera.Properties
{
    using Camera = P1.CameraSdk.Camera;
    class PropertyModel : PropertyChangedBase
    {
        /// <summary>
        /// Callback that receives the model whose value was just written; see SignalValueChange.
        /// </summary>
        public delegate void NotifyValueChange(PropertyModel propertyModel);
        /// <summary>
        /// Replaces the default message box; receives a title plus the unformatted message with its
        /// format arguments.
        /// </summary>
        public delegate void UserMessage(string title, string message, params object[] args);

        protected Camera             _camera;
        protected PropertySpec       _propertySpecification;
        /// <summary>
        /// Set to true by ReadProperty once a spec with a non-null value is read; the getters below
        /// return defaults until then.
        /// </summary>
        protected bool               _isSpecificationValid;
        private   string             _propertyName;
        protected bool               _showInfoButton                     = true;
        /// <summary>
        /// Duplicates are allowed: a delegate subscribed twice is called twice per write, and
        /// Remove drops one occurrence.
        /// </summary>
        private   List<NotifyValueChange> _valueChangeSubscriberList     = new List<NotifyValueChange>();

        /// <summary>
        /// With readProperty false, nothing is fetched and the model reports defaults until
        /// ReadProperty or Notify runs.
        /// </summary>
        public PropertyModel(Camera camera, uint propertyId, string name = null, bool readProperty = true, bool showInfoButton = true)
        {
            PropertyId       = propertyId;
            _camera           = camera;
            _propertyName     = name;
            _showInfoButton   = showInfoButton;
            UserMessageDelegate = null;

            if (readProperty)
            {
                ReadProperty();
            }
        }

        /// <summary>
        /// Any camera notification triggers a full re-read of the spec, whatever the event is.
        /// </summary>
        public virtual void Notify(INotificationEvent notificationEvent)
        {
            ReadProperty();
        }

        /// <summary>
        /// Hook called after each successful read and each successful write, before subscribers are
        /// told.
        /// </summary>
        protected virtual void SpecificationIsUpdated(bool isSpecificationValid)
        {
        }

        public void SubscribeValueChanges(NotifyValueChange subscriber)
        {
            _valueChangeSubscriberList.Add(subscriber);
        }

        public void UnsubscribeValueChanges(NotifyValueChange subscriber)
        {
            _valueChangeSubscriberList.Remove(subscriber);
        }

        private void SignalValueChange()
        {
            foreach (NotifyValueChange subscriber in _valueChangeSubscriberList)
            {
                subscriber.Invoke(this);
            }
        }

        protected bool ReadProperty()
        {
            try
            {
                if (_camera == null)
                {
                    Logger.LogWarning("Trying to get a property, but camera=null");
                    return false;
                }

                // A null spec keeps whatever spec and validity were cached before.
                PropertySpec propertySpecification = _camera.PropertySpec(PropertyId);
                if (propertySpecification == null)
                {
                    Logger.LogWarning($"Cannot get property spec for propertyId {PropertyId}");
                    return false;
                }
                _propertySpecification = propertySpecification;

                // A spec without a value is still cached but does not make the model valid; a flag
                // that is already set stays set.
                if (_propertySpecification.Value != null)
                {
                    _isSpecificationValid = true;
                }

                // Subclasses update first, then the view is told that the derived state properties
                // may have changed.
                SpecificationIsUpdated(_isSpecificationValid);
                NotifyOfPropertyChange(()  => IsEnabled);
                NotifyOfPropertyChange(()  => IsReadOnly);
                NotifyOfPropertyChange(()  => IsWritable);
                NotifyOfPropertyChange(()  => PropertyName);
                NotifyOfPropertyChange(()  => PropertyGroup); 

                return true;
            }
            catch (Exception exception)
            {
                // Camera errors are only logged; the caller sees false.
                HandleException(exception, "Reading Property");
                return false;
            }
        }

        [SuppressMessage("ReSharper", "RedundantCatchClause")]
        public virtual bool WriteProperty(PropertyValue value, bool signalSubscribers = true)
        {
            try
            {
                if (_camera == null)
                {
                    ShowUserMessage("Error writing property", "Trying to set a property, but camera=null");
                    return false;
                }

                if (value == null)
                {
                    ShowUserMessage("Error writing property", "Trying to set a property but value=null");
                    return false;
                }

                // The cached value is replaced before the camera call, so on failure the catch
                // re-reads the spec to bring the cache back in line with the camera.
                _propertySpecification.Value = value;
                _camera.SetProperty(PropertyId, _propertySpecification.Value);
                SpecificationIsUpdated(_isSpecificationValid);
                // Subscribers are called only after the camera accepted the value, and only when
                // the caller asks for it.
                if (signalSubscribers)
                {
                    SignalValueChange();
                }
                return true;
            }
            catch (Exception exception)
            {
                HandleException(exception, "Reading Property");
                ReadProperty();
                return false;
            }
        }

        protected virtual void ShowUserMessage(string title, string message, params object[] args)
        {
            // The message is a format string, so a literal brace in it must be doubled or
            // string.Format throws.
            string s = string.Format(message, args);
            Logger.LogInformation("PropertyModel: " + s);

            if (UserMessageDelegate != null)
            {
                // The delegate gets the raw message and arguments, leaving formatting to it, and a
                // title prefixed with the property name.
                UserMessageDelegate.Invoke(PropertyName + ":" + title, message, args);
            }
            else
            {
                MessageBox.Show(s, "Camera Property " + PropertyName + ": " + title, MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        protected void HandleException(Exception exception, string title)
        {
            // SDK errors log their code and SDK message; any other exception logs its full text.
            SdkException camException = exception as SdkException;
            if (camException != null)
            {
                Logger.LogWarning($"CameraSDKException: {camException.ErrorCode} Message: {camException.ErrorMessage}");
            }
            else
            {
               Logger.LogWarning($"Exception: " + exception.ToString() + " Message: " + exception.Message);
            }
        }

        /// <summary>
        /// Settable only from outside; when it is unset, ShowUserMessage falls back to a WPF
        /// message box.
        /// </summary>
        public UserMessage UserMessageDelegate { private get; set; }

        public uint PropertyId { get; }
        /// <summary>
        /// A name given to the constructor wins; otherwise the spec's name is used, or an empty
        /// string while the spec is invalid.
        /// </summary>
        public string PropertyName
        {
            get
            {
                if (_propertyName != null)
                {
                    return _propertyName;
                }

                if (!_isSpecificationValid)
                {
                    return "";
                }

                return _propertySpecification.Name;
            }
        }

        public string PropertyGroup
        {
            get
            {
                if (!_isSpecificationValid)
                {
                    return "";
                }

               return _propertySpecification.GroupName;
            }
        }

        /// <summary>
        /// While the spec is invalid, the property counts as not writable, read-only and disabled.
        /// </summary>
        public bool IsWritable
        {
            get
            {
                if (!_isSpecificationValid)
                {
                    return false;
                }

                return ! _propertySpecification.ReadOnly;
            }
        }
        public bool IsReadOnly
        {
            get
            {
                if (!_isSpecificationValid)
                {
                    return true;
                }
                return _propertySpecification.ReadOnly;
            }
        }
        public bool IsEnabled
        {
            get
            {
                if (!_isSpecificationValid)
                {
                    return false;
                }
                return _propertySpecification.Enabled;
            }
        }
        public bool ShowInfoButton
        {
            get => _showInfoButton;
            set => Set(ref _showInfoButton, value);
        }

        /// <summary>
        /// Returns a None-typed value instead of null while the spec is invalid, so callers need no
        /// null check.
        /// </summary>
        public PropertyValue PropertyValue
        {
            get
            {
                if (!_isSpecificationValid)
                {
                    return new PropertyValue(PropertyType.None);
                }

                return _propertySpecification.Value;
            }
        }
    }
}

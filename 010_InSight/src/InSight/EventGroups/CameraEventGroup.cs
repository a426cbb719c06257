using System.Collections.Generic;

using P1Infrastructure.DataEvents;
using System;

namespace InSight.EventGroups
{
    /// <summary>
    /// EventGroup for all camera-related events.
    /// </summary>
    public class CameraEventGroup
    {
        /// <summary>
        /// The minimum-interval range tops out at 5000 ms, exactly where the maximum-interval range
        /// begins, so any valid minimum is at most any valid maximum. Keep this boundary aligned if
        /// either range changes.
        /// </summary>
        public const UInt32 CaptureIntervalMinMsMin = 200;
        public const UInt32 CaptureIntervalMinMsMax = 5000;
        public const UInt32 CaptureIntervalMinMsDefault = 1000;

        public const UInt32 CaptureIntervalMaxMsMin = 5000;
        public const UInt32 CaptureIntervalMaxMsMax = 60000;
        public const UInt32 CaptureIntervalMaxMsDefault = 10000;

        public DataEvent<bool> AddCapturedImagesToProject { get; set; }
        public DataEvent<string> CaptureFolder { get; set; }
        public DataEvent<List<Tuple<string, string>>> IpCameraList { get; set; }

        /// <summary>
        /// List of camera serialnumbers expected to be _discovered_ (not open).
        ///
        /// The membership in this list is the primary mechanism used to determine if a
        /// camera is expected or not. It is _not_ necessary for the camera to map this list
        /// when open.
        ///
        /// We need this as any camera may disappear during the session, 
        /// which we need to surface in the UI. 
        ///
        /// This list is updated dynamically (even if the camera app is closed) and 
        /// is the primary mecanism used to assosiate a camera with a settings group for 
        /// a unique camera.
        /// </summary>
        public DataEvent<List<string>> ExpectedCameraList { get; set; }

        /// <summary>
        /// Intervaltime in milliseconds for interval triggering.
        /// </summary>
        public DataEvent<UInt32> CaptureIntervalMs { get; set; }

        /// <summary>
        /// Minimum interval time in milliseconds for interval triggering.
        /// </summary>
        public DataEvent<UInt32> CaptureIntervalMinMs { get; set; }

        /// <summary>
        /// Maximum interval time in milliseconds for interval triggering.
        /// </summary>
        public DataEvent<UInt32> CaptureIntervalMaxMs { get; set; }

        public DataEvent<bool> AutoExpect { get; set; }
        public DataEvent<bool> EnableIntervalTriggering { get; set; }
        public DataEvent<bool> UiShowAdvancedSettings { get; set; }
        public DataEvent<bool> LinkEnabled { get; set; }
        public DataEvent<int> Layout { get; set; }
        public DataEvent<bool> KeepAutoExposureImages { get; set; }
        public DataEvent<bool> EnableImageIdLog { get; set; }
        public DataEvent<bool> EnableExifLog { get; set; }
        public DataEvent<bool> GpsTimeIsUTC { get; set; }
        public DataEvent<bool> EnableNoGpsAlarm { get; set; }

        public DataEvent<bool> EnableHwSynchronization { get; set; }
        public DataEvent<bool> ShowFocusControls { get; set; }

        /// <summary>
        /// Invert shortcutkeys for ISO settings. For users with left hand preference in use.
        /// </summary>
        public DataEvent<bool> InvertIsoControl { get; set; }

        /// <summary>
        /// Invert shortcutkeys for Av settings. For users with left hand preference in use.
        /// </summary>
        public DataEvent<bool> InvertAvControl { get; set; }

        /// <summary>
        /// Invert shortcutkeys for Tv settings. For users with left hand preference in use.
        /// </summary>
        public DataEvent<bool> InvertTvControl { get; set; }

        /// <summary>
        /// Invert shortcutkeys for Exposure compensation. For users with left hand preference in use.
        /// </summary>
        public DataEvent<bool> InvertExposureCompensationControl { get; set; }

        public DataEvent<string> LeadCamera { get; set; }

        /// <summary>
        /// Most events here carry no range, so their values are only limited by their type.
        /// </summary>
        public CameraEventGroup()
        {
            AddCapturedImagesToProject = new DataEvent<bool>(nameof(AddCapturedImagesToProject), true);
            CaptureFolder = new DataEvent<string>(nameof(CaptureFolder), "");

            // Both lists start empty, meaning no IP cameras are configured and no cameras are
            // expected until some are added.
            IpCameraList = new DataEvent<List<Tuple<string, string>>>(nameof(IpCameraList), []);
            ExpectedCameraList = new DataEvent<List<string>>(nameof(ExpectedCameraList), []);
            // The capture interval has no bounds of its own. Its 2000 ms default happens to lie
            // between the default minimum of 1000 and the default maximum of 10000.
            CaptureIntervalMs = new DataEvent<UInt32>(nameof(CaptureIntervalMs), 2000);
            // Default 1000 ms, allowed from 200 to 5000 ms.
            CaptureIntervalMinMs = new DataEvent<UInt32>(
                nameof(CaptureIntervalMinMs),
                CaptureIntervalMinMsDefault,
                CaptureIntervalMinMsMin,
                CaptureIntervalMinMsMax);
            // Default 10000 ms, allowed from 5000 to 60000 ms.
            CaptureIntervalMaxMs = new DataEvent<UInt32>(
                nameof(CaptureIntervalMaxMs),
                CaptureIntervalMaxMsDefault,
                CaptureIntervalMaxMsMin,
                CaptureIntervalMaxMsMax);
            AutoExpect = new DataEvent<bool>(nameof(AutoExpect), true);
            EnableIntervalTriggering = new DataEvent<bool>(nameof(EnableIntervalTriggering), false);
            UiShowAdvancedSettings = new DataEvent<bool>(nameof(UiShowAdvancedSettings), false);
            LinkEnabled = new DataEvent<bool>(nameof(LinkEnabled), false);
            KeepAutoExposureImages = new DataEvent<bool>(nameof(KeepAutoExposureImages), true);
            EnableImageIdLog = new DataEvent<bool>(nameof(EnableImageIdLog), false);
            EnableExifLog = new DataEvent<bool>(nameof(EnableExifLog), false);
            GpsTimeIsUTC = new DataEvent<bool>(nameof(GpsTimeIsUTC), false);
            EnableNoGpsAlarm = new DataEvent<bool>(nameof(EnableNoGpsAlarm), true);
            EnableHwSynchronization = new DataEvent<bool>(nameof(EnableHwSynchronization), false);
            // Layout is a bare integer whose default is 4. No range is applied to it.
            Layout = new DataEvent<int>(nameof(Layout), 4);
            ShowFocusControls = new DataEvent<bool>(nameof(ShowFocusControls), true);
            LeadCamera = new DataEvent<string>(nameof(LeadCamera), string.Empty);

            // All four inversion flags default to off, which keeps the normal key direction.
            InvertIsoControl = new DataEvent<bool>(nameof(InvertIsoControl), false);
            InvertAvControl = new DataEvent<bool>(nameof(InvertAvControl), false);
            InvertTvControl = new DataEvent<bool>(nameof(InvertTvControl), false);
            InvertExposureCompensationControl = new DataEvent<bool>(nameof(InvertExposureCompensationControl), false);
        }
    }
}

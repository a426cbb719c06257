using System.Linq;
using Caliburn.Micro;

namespace InSight.Camera
{
    public class CameraDefinitions
    {


        /// <summary>
        /// Property Reference IDs.
        /// </summary>
        /// 
        public enum PropertyId
        {
            Manufacturer = 1,                   // r/o
            Model = 2,                          // r/o
            Serial = 3,                         // r/o
            Firmware = 4,                       // r/o
            HardwareConfig = 6,                 // r/o
            ModelId = 10,                       // r/o
            /// <summary>
            /// Matches Serial except on UltraDense cameras, where it identifies the base.
            /// </summary>
            SystemSerialNumber = 12,            // r/o Gets the serial number of the base of an UltraDense camera. The same as Serial for other products.
            UnitNumber = 13,
            UnitName = 14,                      // r/o
            Profile = 18,
            ReleaseNote = 19,

            // Image settings
            TypicalFileSize = 101,
            FileFormat = 102,
            Compression = 103,
            ImageOrientation = 104,
            StorageCapacity = 106,              // r/o
            CameraOrientationSetup = 111,
            ISO = 120,
            WhiteBalance = 122,
            WhiteBalanceSetCustom = 123,
            WhiteBalanceCustom1 = 124,
            WhiteBalanceCustom2 = 125,
            WhiteBalanceCustom3 = 126,
            BlackRefCreate = 127,
            BlackRef = 128,                     // r/o
            Antiflickering = 141,
            HDMIMode = 142,

            // Front status fields
            CaptureCount = 200,                 // r/o - Number of images taken over the cameras lifetime     
            BackBatteryCapacity = 201,          // r/o - Remaining memory battery capacity in percentage
            SensorTemperature = 203,            // r/o
            BackBatteryState = 204,             // r/o memory backup battery
            CameraBatteryCapacity = 205,        // r/o
            CameraBatteryState = 206,           // r/o
            SystemBatteryCapacity = 207,        // r/o
            SystemBatteryState = 208,           // r/o internal monitoring battery
            SystemTime = 220,                   // Time this device has on its clock
            StorageMode = 230,                  // Selects where to store captured images
            Copyright = 232,
            CurrentTime = 234,                  // Get the current time from GPS
            SetTime = 235,                      // Set the time to GPS
            CustomInformation = 237,

            // Position settings
            GPS = 250,
            GPSReceiver = 251,
            GPSBaudRate = 252,
            DeviceType = 253,
            DjiPsdkBaudRate = 255,
            MavLinkBaudRate = 256,
            SerialLink = 260,
            ForwardHwTrigger = 271,
            /// <summary>
            /// Listed out of numeric order; its value, not its position, identifies it.
            /// </summary>
            DJIPositioningMode = 261,

            // Service Commands
            ServiceCommand = 500,  // w/o

            // Lens settings
            ExposureProgram = 1000,
            EVSteps = 1001,
            ShutterSpeed = 1002,
            Aperture = 1003,
            ExposureComp = 1004,
            Meteringmode = 1006,
            ShutterMode = 1008,
            Drive = 1009,
            AFMode = 1010,
            AFDrive = 1011,
            ShutterSpeed_us = 1012,
            MirrorUp = 1020,
            ExpError = 1021,                    // r/o
            FocusAdjust_Discrete = 1022,
            FocusAdjust_Continuous = 1023,
            LeafShutterCount = 1025,
            ApertureCount = 1026,               // r/o
            ShutterModeActual = 1028,           // r/o
            RemoteFocus = 1029,
            FocusMarker = 1030,
            FocusDriveEncoderTarget = 1032,
            FocusDriveDistanceTarget = 1033,
            FocusDriveEncoderCurrentValue = 1034,  // r/o
            FocusDriveDistanceCurrent = 1035,   // r/o
            AEPriority = 1040,

            ISOMin = 1051,                      // r/o
            ISOMax = 1052,                      // r/o
            ShutterSpeedMin = 1053,             // r/o
            ShutterSpeedMax = 1054,             // r/o
            ApertureMin = 1055,                 // r/o
            ApertureMax = 1056,                 // r/o
            LeafShutterCountLimit = 1061,       // r/o
            LeafShutterTemperature = 1062,      // r/o
            AutoFocusMinDistance = 1086,        // r/o
            AutoFocusMaxDistance = 1087,        // r/o
            LensModel = 1151,                   // r/o
            LensFirmware = 1152,                // r/o
            ShutterSerialNo = 1155,             // r/o
            FocalLength = 1160,                 // r/o
            LensSerial = 1161,                  // r/o
            LensCenterOffsetX = 1165,           // r/o
            LensCenterOffsetY = 1166,           // r/o

            UnsavedImages = 1200,               // Number of Unsaved Images
            /// <summary>
            /// Corresponds to the camera's readiness for capture, which blocks triggering when
            /// false.
            /// </summary>
            ReadyForCapture = 1201,
            Previews = 1204,                    // Turns Preview images on, and controls which type of preview
            LiveViewActive = 1205,              // Legacy ?
            Message = 1206,                     // r/w
            Acknowledge = 1207,                 // r/w
            PreviewSize = 1208,                 // Large or Small Previews

            PowerXQD = 1210,                    // obsolete - probably empty memory card
            PowerUSB = 1211,                    // obsolete - probably empty memory card
            Power10G = 1212,                    // obsolete - probably empty memory card
            PoweriXLink = 1213,
            HDMILiveView = 1220,                // r/w   turns on HDMI image - will use HDMIPreview for type of preview
            HDMIOverlay = 1221,                 // r/w
            LowPowerMode = 1240,
            HDMIPreview = 1241,                 // immediate, static, live
            FormatXQD = 1242,
            OverlayLayout = 1244,
            Transparency = 1245,
            HDMIPreviewTime = 1246,
            HDMIPreviewOrientation = 1247,
            HDMILiveViewZoom = 1248,

            // Network setup
            StaticSetup = 1251,                 // provides list of IP Addresses for a static setup camera
            IPAddress = 1252,
            Netmask = 1253,
            Gateway = 1254,
            DHCPEnabled = 1255,
            DHCPAddress = 1256,
            StatusAction = 1257,
            DHCPMode = 1258,

            // Bonjour setup
            BonjourIsRunning = 1260,            // r/o
            BonjourEnable = 1261,               // r/w
            BonjourEnabledAtPowerOn = 1262,     // r/w
            SequenceType = 1270,
            /// <summary>
            /// Also out of order within the block; values remain fixed.
            /// </summary>
            HostName = 1263,                    // r/o

            CustomWB = 1290,                    // r/w
            /// <summary>
            /// The E-numbers on these entries are kept as given and are not explained here.
            /// </summary>
            ActionRestore = 1291,               // E38
            ToFromCard = 1292,                  // E36
            NetworkSetup = 1293,                // E37

            // Image location
            LocalStorage = 1301,                // E23
            HostStorage = 1302,                 // E24
            XQD = 1303,
            SD = 1304,                          // r/o
            SDStorage = 1305,                   // E81

            // Focus zoom/pan settings
            ZoomPanX = 1310,
            ZoomPanY = 1311,
            FocusPeaking = 1312,
            FocusPeakingThreshold = 1313,

            // PTP getters
            PTPIsRunning = 1320,            // r/o
            PTPEnable = 1321,               // E39
            PTPEnabledAtPowerOn = 1322,     // r/w
            PTPStatus = 1323,               // r/o  used as PTP reporting in real time
            /// <summary>
            /// Nanoseconds, as the name says.
            /// </summary>
            LastadjustmentfromPTPmaster_ns = 1324,  // Time adjustment of last clock update in ns

            // IP Authentication settings
            IPAuthentication = 1330,
            SetIPAuthCode = 1331,
            USBmassstoragesetup = 1340,

            // Diagnostics setup
            DiagnosticsToStorageConfig = 1401,

            /// <summary>
            /// Pascals.
            /// </summary>
            AirPressure = 1901,                 // r/o Air pressure in Pascal

            TraceMessage = 6050,                // r/w
            TraceMessageAck = 6051,             // r/w
            TraceEnabled = 6052,                // r/w
        }
    }
}

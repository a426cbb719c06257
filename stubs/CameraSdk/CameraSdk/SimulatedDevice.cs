// Stand-in for a camera device (simulated): its properties, its clock and capture counter, and the raw images it takes.
using System.Globalization;
using P1.ImageSdk;

namespace P1.CameraSdk;

internal sealed class SimulatedDevice
{
    private static readonly object _devicesLock = new();
    private static List<SimulatedDevice> _devices;
    private readonly object _lock = new();
    private readonly Dictionary<uint, PropertySpec> _specs = [];
    private readonly List<string> _log = [];
    private readonly List<string> _files = [];
    private Camera _openBy;
    private uint _captureNumber;

    private SimulatedDevice(string serial, TetherConnection connection, string ip)
    {
        Serial = serial;
        Connection = connection;
        Ip = ip;
        AddProperties();
    }

    public string Serial { get; }
    public TetherConnection Connection { get; }
    public string Ip { get; }
    public bool IsOpen { get { lock (_lock) return _openBy != null; } }

    public CameraDescriptor Descriptor => new()
    {
        Name = "Simulated Camera", SerialNum = Serial, IPv4 = Ip ?? string.Empty, Connection = Connection, IsOpen = IsOpen
    };

    public static List<SimulatedDevice> All()
    {
        lock (_devicesLock)
        {
            if (_devices == null)
            {
                string setting = Environment.GetEnvironmentVariable("P1_SIMULATED_CAMERAS");
                _devices = [];
                foreach (string entry in (string.IsNullOrWhiteSpace(setting) ? "usb:SIM0001" : setting).Split(';', StringSplitOptions.RemoveEmptyEntries))
                {
                    string[] parts = entry.Split(':', 2);
                    bool ip = parts[0].Trim().Equals("ip", StringComparison.OrdinalIgnoreCase);
                    string id = parts.Length > 1 ? parts[1].Trim() : parts[0].Trim();
                    _devices.Add(ip ? new SimulatedDevice($"IP{_devices.Count + 1:0000}", TetherConnection.kTcpIp, id)
                                    : new SimulatedDevice(id, TetherConnection.kUsb30, null));
                }
            }
            return [.. _devices];
        }
    }

    public static SimulatedDevice ForIp(string ip)
    {
        All();
        lock (_devicesLock)
        {
            var device = _devices.FirstOrDefault(d => d.Ip == ip);
            if (device == null)
            {
                device = new SimulatedDevice($"IP{_devices.Count + 1:0000}", TetherConnection.kTcpIp, ip);
                _devices.Add(device);
                Listener.Post(new NotificationEvent { Type = EventType.CameraFound, Camera = device.Descriptor, Device = device });
            }
            return device;
        }
    }

    public void Open(Camera camera)
    {
        lock (_lock)
        {
            if (_openBy != null)
                throw new SdkException(ErrorCode.NotSupported, $"Camera {Serial} is already open");
            _openBy = camera;
        }
        Log("Opened");
        Listener.Post(new NotificationEvent { Type = EventType.CameraOpened, Camera = Descriptor, Device = this });
    }

    public void Close(Camera camera)
    {
        lock (_lock)
        {
            if (_openBy != camera)
                return;
            _openBy = null;
        }
        Log("Closed");
        Listener.Post(new NotificationEvent { Type = EventType.CameraDisconnected, Camera = Descriptor, Device = this });
        Listener.Post(new NotificationEvent { Type = EventType.CameraClosed, Camera = Descriptor, Device = this });
    }

    public uint[] PropertyIds()
    {
        lock (_lock)
            return [.. _specs.Keys.Order()];
    }

    public PropertySpec Spec(uint id)
    {
        lock (_lock)
        {
            if (id == 220 || id == 234)
                SetValue(id, new PropertyValue(PropertyType.String) { StringValue = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) });
            return _specs.TryGetValue(id, out var spec) ? spec
                : throw new SdkException(ErrorCode.PropertyNotFound, $"The camera has no property {id}");
        }
    }

    public bool Set(uint id, PropertyValue value)
    {
        lock (_lock)
        {
            var spec = _specs.TryGetValue(id, out var s) ? s : throw new SdkException(ErrorCode.PropertyNotFound, $"The camera has no property {id}");
            if (spec.ReadOnly)
                throw new SdkException(ErrorCode.PropertyReadOnly, $"Property {spec.Name} is read-only");
            if (spec.Range is { Has: true } range &&
                (Number(value) < Number(range.Min) || Number(value) > Number(range.Max)))
                throw new SdkException(ErrorCode.InvalidValue, $"{value} is outside the range of {spec.Name}");
            if (spec.ValueMapper != null && spec.ValueMapper.Length > 0 && !spec.ValueMapper.Contains(value))
                throw new SdkException(ErrorCode.InvalidValue, $"{value} is no value of {spec.Name}");
            if (spec.Value.Equals(value))
                return false;
            SetValue(id, value);
            if (id == 1033)
                SetValue(1035, value);
            if (id == 1032)
                SetValue(1034, value);
        }
        Log($"Set {id} = {value}");
        PostProperty(id);
        return true;
    }

    public void Capture(Camera camera)
    {
        uint number;
        double iso, shutter, aperture;
        lock (_lock)
        {
            number = ++_captureNumber;
            iso = Number(_specs[120].Value);
            shutter = Number(_specs[1002].Value) / 1e6;
            aperture = Number(_specs[1003].Value) / 10.0;
            SetValue(200, new PropertyValue(PropertyType.UInt32) { IntValue = (long)Number(_specs[200].Value) + 1 });
        }
        PostProperty(200);
        Log($"Capture {number}: ISO {iso}, {shutter:0.######} s, f/{aperture}");
        var device = this;
        Task.Run(() =>
        {
            string fileName = $"{Serial}_{number:000000}.IIQ";
            byte[] data = RawFile.CreateSimulatedCapture(new SimulatedCapture
            {
                Serial = Serial, Model = "Simulated Camera", CaptureNumber = number, Iso = iso, ShutterSeconds = shutter,
                Aperture = aperture, FocalLength = 80, Time = DateTime.UtcNow, Firmware = "1.0.0"
            });
            Listener.Post(new NotificationEvent { Type = EventType.ImageTransferBegin, Device = device, Camera = Descriptor });
            Listener.Post(new NotificationEvent { Type = EventType.ImageTransferProgress, Device = device, Camera = Descriptor, TransferProgressPercent = 100 });
            lock (_lock)
                _files.Add(fileName);
            if (camera.Subscriptions.FullImages.IsSubscribed)
                Listener.Post(new NotificationEvent { Type = EventType.CameraImageReady, Device = device, Camera = Descriptor, FullImage = new FullImage(fileName, data) });
        });
    }

    public string LogText()
    {
        lock (_lock)
            return string.Join(Environment.NewLine, _log);
    }

    public List<string> CapturedFiles()
    {
        lock (_lock)
            return [.. _files];
    }

    /// <summary>Adds a line to the camera's log; while tracing is on (6052) the line is also sent as the trace message (6050).</summary>
    public void Log(string text)
    {
        string line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {Serial}: {text}";
        bool trace;
        lock (_lock)
        {
            _log.Add(line);
            trace = _specs.TryGetValue(6052, out var enabled) && enabled.Value.IntValue == PropertyValue.kTrue;
            if (trace)
                SetValue(6050, Text(line));
        }
        if (trace)
            PostProperty(6050);
    }

    private void PostProperty(uint id) =>
        Listener.Post(new NotificationEvent { Type = EventType.PropertyChanged, PropertyId = id, Device = this, Camera = Descriptor });

    private static double Number(PropertyValue value) => value?.FloatValue ?? value?.IntValue ?? 0;

    private void SetValue(uint id, PropertyValue value)
    {
        var spec = _specs[id];
        _specs[id] = new PropertySpec
        {
            Id = spec.Id, Name = spec.Name, Description = spec.Description, GroupName = spec.GroupName, UnitString = spec.UnitString,
            DisplayIndex = spec.DisplayIndex, ReadOnly = spec.ReadOnly, SelectOnly = spec.SelectOnly, UserLevel = spec.UserLevel,
            Default = spec.Default, Range = spec.Range, ValueMapper = spec.ValueMapper,
            Value = new PropertyValue(spec.Value.Type) { IntValue = value.IntValue, FloatValue = value.FloatValue, StringValue = value.StringValue, PresentationString = value.PresentationString }
        };
    }

    private void Add(uint id, string name, string group, PropertyValue value, bool readOnly = false, PropertyRange range = null,
        PropertyValue[] values = null, string unit = "", PropertyUserLevel level = PropertyUserLevel.Beginner)
    {
        _specs[id] = new PropertySpec
        {
            Id = id, Name = name, Description = name, GroupName = group, Value = value, Default = value.Copy(), ReadOnly = readOnly,
            Range = range ?? new PropertyRange { Has = false }, ValueMapper = values, SelectOnly = values != null, UnitString = unit,
            DisplayIndex = (uint)_specs.Count, UserLevel = level
        };
    }

    private static PropertyValue Int(long v, string text = null) => new(PropertyType.Int32) { IntValue = v, PresentationString = text };
    private static PropertyValue UInt(long v) => new(PropertyType.UInt32) { IntValue = v };
    private static PropertyValue Float(double v) => new(PropertyType.Float) { FloatValue = v };
    private static PropertyValue Text(string v) => new(PropertyType.String) { StringValue = v };
    private static PropertyValue Bool(bool v) => new(PropertyType.Bool) { IntValue = v ? PropertyValue.kTrue : PropertyValue.kFalse };
    private static PropertyRange Range(PropertyValue min, PropertyValue max) => new() { Has = true, Min = min, Max = max };

    private void AddProperties()
    {
        const string info = "Camera Info", exposure = "Exposure", focus = "Focus", status = "Capture Status", setup = "Capture Setup";
        Add(1, "Manufacturer", info, Text("Simulated"), true);
        Add(2, "Model", info, Text("Simulated Camera"), true);
        Add(3, "Serial", info, Text(Serial), true);
        Add(4, "Firmware", info, Text("1.0.0"), true);
        Add(14, "Unit Name", info, Text(Serial), true);
        Add(120, "ISO", exposure, Int(100), values: [Int(50, "50"), Int(100, "100"), Int(200, "200"), Int(400, "400"), Int(800, "800"), Int(1600, "1600")]);
        Add(1000, "Exposure Program", exposure, Int(1, "Manual"), values: [Int(1, "Manual"), Int(2, "Shutter Priority"), Int(3, "Aperture Priority"), Int(4, "Auto")]);
        Add(1002, "Shutter Speed", exposure, UInt(1000), range: Range(UInt(100), UInt(1_000_000)), unit: "us");
        Add(1003, "Aperture", exposure, UInt(56), range: Range(UInt(28), UInt(220)), unit: "f/10");
        Add(1004, "Exposure Compensation", exposure, Float(0), range: Range(Float(-3), Float(3)), unit: "EV");
        Add(1032, "Focus Drive Encoder Target", focus, Int(500), range: Range(Int(0), Int(1000)), level: PropertyUserLevel.Expert);
        Add(1033, "Focus Drive Distance Target", focus, Float(10), range: Range(Float(0.5), Float(1000)), unit: "m");
        Add(1034, "Focus Drive Encoder Current", focus, Int(500), true, level: PropertyUserLevel.Expert);
        Add(1035, "Focus Drive Distance Current", focus, Float(10), true, unit: "m");
        Add(1086, "Auto Focus Min Distance", focus, Float(0.5), true, unit: "m");
        Add(1087, "Auto Focus Max Distance", focus, Float(1000), true, unit: "m");
        Add(1160, "Focal Length", info, Float(80), true, unit: "mm");
        Add(1151, "Lens Model", info, Text("Simulated 80mm"), true);
        Add(200, "Capture Count", status, UInt(0), true);
        Add(203, "Sensor Temperature", status, Float(35.0), true, unit: "°C");
        Add(220, "System Time", status, Text(string.Empty), true);
        Add(234, "Current Time", status, Text(string.Empty), true);
        Add(235, "Set Time", setup, Text(string.Empty));
        Add(237, "Custom Information", setup, Text(string.Empty));
        Add(271, "Forward HW Trigger", setup, Bool(false));
        Add(1201, "Ready For Capture", status, Bool(true), true);
        Add(1206, "Message", status, Text(string.Empty), true);
        Add(6050, "Trace Message", status, Text(string.Empty), true, level: PropertyUserLevel.SDKEngineer);
        Add(6051, "Trace Message Acknowledge", status, Bool(false), level: PropertyUserLevel.SDKEngineer);
        Add(6052, "Trace Enabled", status, Bool(false), level: PropertyUserLevel.SDKEngineer);
        Add(1027297, "Histogram Updates", status, new PropertyValue(PropertyType.Int64) { IntValue = 0 }, level: PropertyUserLevel.SDKInternal);
    }
}

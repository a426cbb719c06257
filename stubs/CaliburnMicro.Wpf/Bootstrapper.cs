// Stand-in for Caliburn.Micro's WPF platform part: the bootstrapper base that an Application starts
// (platform provider, assembly source, container hooks, root view display).
using System.Reflection;

namespace Caliburn.Micro;

public abstract class BootstrapperBase
{
    private bool _isInitialized;

    protected Application Application { get; private set; }

    /// <summary>Sets up the platform part; call it from the derived constructor.</summary>
    public void Initialize()
    {
        if (_isInitialized)
            return;
        _isInitialized = true;
        PlatformProvider.Current = new XamlPlatformProvider();
        AssemblySource.Instance.Clear();
        AssemblySource.Instance.AddRange(SelectAssemblies());
        // These hooks are set before Configure runs here; Caliburn.Micro sets them after
        // Configure.
        IoC.GetInstance = GetInstance;
        IoC.GetAllInstances = GetAllInstances;
        IoC.BuildUp = BuildUp;

        Application = Application.Current;
        if (Application != null)
        {
            Application.Startup += OnStartup;
            Application.Exit += OnExit;
            Application.DispatcherUnhandledException += OnUnhandledException;
        }
        Configure();
    }

    protected virtual void Configure() { }

    /// <summary>
    /// This stub lists the entry assembly, or the bootstrapper's own when there is none;
    /// Caliburn.Micro by default lists only the assembly of the bootstrapper's type.
    /// </summary>
    protected virtual IEnumerable<Assembly> SelectAssemblies() => new[] { Assembly.GetEntryAssembly() ?? GetType().Assembly };

    protected virtual object GetInstance(Type service, string key) => service == null ? null : Activator.CreateInstance(service);

    protected virtual IEnumerable<object> GetAllInstances(Type service) => new[] { GetInstance(service, null) };

    protected virtual void BuildUp(object instance) { }

    protected virtual void OnStartup(object sender, StartupEventArgs e) { }

    protected virtual void OnExit(object sender, EventArgs e) { }

    protected virtual void OnUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e) { }

    /// <summary>Shows the root model in the main window.</summary>
    protected async Task DisplayRootViewForAsync(object rootModel, IDictionary<string, object> settings = null)
    {
        var windowManager = IoC.Get<IWindowManager>() ?? new WindowManager();
        await windowManager.ShowWindowAsync(rootModel, null, settings);
    }

    protected Task DisplayRootViewForAsync(Type viewModelType, IDictionary<string, object> settings = null) =>
        DisplayRootViewForAsync(IoC.GetInstance(viewModelType, null), settings);

    protected Task DisplayRootViewForAsync<TViewModel>(IDictionary<string, object> settings = null) =>
        DisplayRootViewForAsync(typeof(TViewModel), settings);
}

/*
 * Models the settings window. SettingsViewBase supplies a closable view model with a title and
 * button items, and SettingsViewModel adds the list of sections. Turning ShowAdvancedSettings on
 * or off pushes the new value through every section, group and item in the tree. On activation a
 * busy cursor is shown and then removed once the dispatcher reaches idle priority.
 */
using Caliburn.Micro;
using P1WindowsFoundation.Window;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace InSight.UiSettings
{
    internal class SettingsViewBase : ClosableViewModel
    {
        public BindableCollection<PropertyChangedBase> ButtonItems { get; set; } = new BindableCollection<PropertyChangedBase>();
        
        public virtual string Title { get; protected set; } = "";
        
        /// <summary>
        /// The base class is constructed with "Close" as its argument.
        /// </summary>
        public SettingsViewBase() : base("Close") {}
    }
    internal class SettingsViewModel : SettingsViewBase
    {
        public BindableCollection<SettingsSectionViewModel> Sections { get; set; } = new BindableCollection<SettingsSectionViewModel>();

        public SettingsViewModel(string name)
        {
            Title = name;
            // No sections exist yet at construction, so this pass only takes effect when it runs
            // again on view load.
            SetupNoOfColumns();
        }

        protected override void OnViewReady(object view)
        {
            base.OnViewReady(view);
        }

        protected override void OnViewAttached(object view, object context)
        {

            base.OnViewAttached(view, context);
        }

        protected override void OnViewLoaded(object view)
        {
            base.OnViewLoaded(view);
            // The column setup runs again here because sections are added after construction.
            SetupNoOfColumns();
        }
        
        public void AddSection(SettingsSectionViewModel section)
        {
            Sections.Add(section);
        }

        void SetupNoOfColumns()
        {
            // Every group in every section is set to a single column.
            int numCols = 1;
            foreach (var section in Sections)
            {
                foreach (var group in section.GroupList)
                {
                    group.NoOfColumns = numCols;
                }
            }
        }

        UiBusyCursor _busyCursor = null;
        protected override Task OnActivatedAsync(CancellationToken cancellationToken)
        {
            // Any cursor left from an earlier activation is disposed before a new one is created.
            _busyCursor?.Dispose();
            _busyCursor = new UiBusyCursor();

            // Invoke blocks until work of higher priority than ApplicationIdle has been processed,
            // so the busy cursor stays up while pending layout and rendering complete.
            Application.Current.Dispatcher.Invoke(DispatcherPriority.ApplicationIdle, new System.Action(() =>
            {
                if (_busyCursor != null)
                {
                    _busyCursor.Dispose();
                    _busyCursor = null;
                }
            }));

            return base.OnActivatedAsync(cancellationToken);
        }

        bool _showAdvancedSettings = false;

        public bool ShowAdvancedSettings
        {
            get
            {
                return _showAdvancedSettings;
            }
            set
            {
                // Items are updated before their group and groups before their section, so when a
                // group or section raises IsVisible, its getter already sees the children's new
                // flags.
                Set(ref _showAdvancedSettings, value);

                foreach (var section in Sections)
                {
                    foreach (var group in section.GroupList)
                    {
                        foreach (var element in group.SettingList)
                        { 
                            element.ShowAdvancedSettings = _showAdvancedSettings;
                        }
                        group.ShowAdvancedSettings = _showAdvancedSettings;
                    }
                    section.ShowAdvancedSettings = _showAdvancedSettings;
                }


            }
        }
    }
}

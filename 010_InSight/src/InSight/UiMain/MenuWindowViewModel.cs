/*
 * Bindable menu items for WPF views. MenuOptionModel holds a localized label, value and type
 * strings, and a checked flag that raises change notification. MenuCheckBox keeps no state of its
 * own: its checked flag reads and writes a shared boolean DataEvent, and each event it receives
 * only re-announces IsChecked. ProcessRecipeDisplayItem is a plain name and default-recipe flag.
 */
using Caliburn.Micro;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using System.Windows.Threading;

namespace InSight.UiMain;

public class MenuOptionModel : PropertyChangedBase
{
    private bool _isChecked;

    public MenuOptionModel(string label, string value, string type, bool isChecked = false)
    {
        Label = Strings.Lookup("Menu.Name", label);
        Value = value;
        Type = type;
        IsChecked = isChecked;
    }

    public string Label { get; set; }
    public string Value { get; set; }
    public string Type { get; set; }
    public bool IsChecked
    {
        get => _isChecked;
        set => Set(ref _isChecked, value);
    }
}

public class MenuCheckBox : PropertyChangedBase, IDataEventHandler
{
    private readonly DataEvent<bool> _dataEvent;

    public MenuCheckBox(string label, DataEvent<bool> dataEvent)
    {
        Label = Strings.Lookup("Generic", label);
        _dataEvent = dataEvent;

        // Dispatcher.CurrentDispatcher belongs to whichever thread runs this constructor.
        DataEventDispatcher handler = new(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
        dataEvent.Subscribe(handler);
    }

    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
        // No value is cached here, so the getter reads the event's current data when the binding
        // refreshes.
        NotifyOfPropertyChange(nameof(IsChecked));
    }

    public bool IsChecked
    {
        get => _dataEvent.Data;
        set => _dataEvent.Data = value;
    }
    public string Label { get; }
}

public class ProcessRecipeDisplayItem
{
    public string Name { get; set; }
    public bool IsDefaultRecipe { get; set; }
}

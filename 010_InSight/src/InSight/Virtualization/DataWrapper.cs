using System.ComponentModel;

namespace InSight.Virtualization;

/// <summary>
/// The placeholder a virtualizing list gives for one index: its Data arrives when the page loads.
/// A wrapper is in use while something (a binding) listens to its changes.
/// </summary>
public class DataWrapper<T> : INotifyPropertyChanged where T : class
{
    private T _data;

    public DataWrapper(int index)
    {
        Index = index;
    }

    public event PropertyChangedEventHandler PropertyChanged;

    public int Index { get; }

    public T Data
    {
        get { return _data; }
        internal set
        {
            _data = value;
            OnPropertyChanged(nameof(Data));
            OnPropertyChanged(nameof(IsLoading));
        }
    }

    /// <summary>True until the page with the item has loaded.</summary>
    public bool IsLoading => _data == null;

    public bool IsInUse => PropertyChanged != null;

    private void OnPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
}

/*
 * Bindable model for one named, collapsible group of property view models. The group counts as
 * visible only while at least one child reports Visible, and an empty group is collapsed. This is
 * computed on each read, so UpdateVisibility must be called after child visibility changes to make
 * bindings re-query it.
 */
using System.Windows;
using Caliburn.Micro;

namespace InSight.UiMain.UiCamera.Properties;

internal class PropertyGroupViewModel(string groupName) : PropertyChangedBase
{
    public string GroupName { get; set; } = groupName;

    public void UpdateVisibility()
    {
        NotifyOfPropertyChange("IsVisible");
    }

    #region Datamembers
    private bool _isExpanded;
    #endregion

    public IObservableCollection<PropertyViewModel> PropertyList { get; set; } = new BindableCollection<PropertyViewModel>();

    public bool IsExpanded
    {
        get => _isExpanded;
        set
        {
            if (_isExpanded == value)
            {
                return;
            }

            _isExpanded = value;
            NotifyOfPropertyChange("IsExpanded");
            // IsChildrenVisible is derived from _isExpanded, so it needs its own notification.
            NotifyOfPropertyChange("IsChildrenVisible");
        }
    }

    public Visibility IsChildrenVisible => _isExpanded ? Visibility.Visible : Visibility.Collapsed;

    public Visibility IsVisible
    {
        get
        {
            if (PropertyList.Count == 0)
            {
                return Visibility.Collapsed;
            }
            else
            {
                foreach (var item in PropertyList)
                {
                    if (item.IsVisible == Visibility.Visible)
                        return Visibility.Visible;
                }
            }

            return Visibility.Collapsed;
        }
    }
}

/*
 * A titled group of setting items inside a section, holding the items in a bindable list together
 * with a column count and the visibility of the group name. The group is shown only when its own
 * flags allow it and at least one of its items is visible.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Threading;
using Caliburn.Micro;
using P1Infrastructure.Localization;

namespace InSight.UiSettings
{
    internal class SettingsGroupViewModel : SettingsItemBase<SettingsGroupView>
    {
        public BindableCollection<Settings2Item> SettingList { get; private set; } = new BindableCollection<Settings2Item>();

        int _noOfColumns = 1;
        

        public SettingsGroupViewModel(string groupName)
        {
            // The localized title is built from a lookup key with the group name as its argument.
            Title = Strings.Lookup("SettingsGroup.Title", groupName);
            if(string.IsNullOrEmpty(groupName))
            {
                // A null or empty name collapses the name header; otherwise NameVisible keeps the
                // enum default, Visible.
                NameVisible = Visibility.Collapsed;
            }
        }

        public void AddSetting(Settings2Item setting)
        {
            SettingList.Add(setting);
            NotifyOfPropertyChange(() => SettingList);
        }

        public int NoOfColumns
        {
            get { return _noOfColumns; }
            set
            {
                Set(ref _noOfColumns, value);
            }
        }

        public Visibility NameVisible { get; set; }

        public override bool ShowAdvancedSettings
        {
            get
            {
                return base.ShowAdvancedSettings;
            }

            set
            {
                base.ShowAdvancedSettings = value;
                NotifyOfPropertyChange(() => IsVisible);
            }
        }

        public override bool IsVisible
        {
            // The group's own flags take precedence, and after that any single visible item is
            // enough: with three items of which one is visible the group shows, while an empty
            // list gives false.
            get { if (!base.IsVisible) return base.IsVisible; bool visible = false; foreach (var setting in SettingList) visible |= setting.IsVisible; return visible; }
            set
            {
                base.IsVisible = value;
            }
        }
    }
}

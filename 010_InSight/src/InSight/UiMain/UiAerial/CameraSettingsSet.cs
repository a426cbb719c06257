/*
 * Holds the camera property sets offered in a pull-down and the names of expanded property groups,
 * shared by every camera view. The selected index chooses both SelectedSetName from SetNames and
 * SelectedPropertySet from PropertySetList at the same position. Changes raise
 * SelectedIndexChangedEvent and GroupExpansionChangedEvent so all views can follow.
 */
using System;
using System.Collections.Generic;

namespace InSight.UiMain.UiAerial;

internal class CameraSettingsSet 
{
    private int _selectedIndex;

    public List<List<uint>> PropertySetList { get; private set; } = new List<List<uint>>();
    public List<string> DefaultExpandedGroupList { get; } = new List<string>();
    private readonly HashSet<string> _expandedGroups = new HashSet<string>(StringComparer.Ordinal);

    public CameraSettingsSet()
    {
        //Group names displayed in pull down list
        SetNames = new List<string> { "Acquisition", "Setup", "Integration", "All" };

        _selectedIndex = 0;
        // The initial selection is index 0 and raises no event.
        SelectedSetName = SetNames[_selectedIndex];

        //Acquisiton properties - camera settings
        var acquisitionProperties = new List<uint>{
            120, 1002, 1003, 1200, 1201, 1062, 203, 1901, 122,
            1052, 1051, 1056, 1055, 1054, 1053, 1040, 1004};

        //Integration properties - camera settings
        var integrationProperties = new List<uint>(acquisitionProperties){
            103, 230, 1204, 1208, 127, 128, 1270};

        //Setup properties - camera settings
        var setupProperties = new List<uint>(integrationProperties){
            2, 4, 10, 3, 12, 14, 13, 18, 19, 232, 237, 200,
            1151, 1152, 1155, 1160, 1161, 1025, 104, 111,
            1251, 1252, 1253, 1254, 1255, 1258, 1256, 1263, 1257, 1291,
            1330, 1331, 1210, 1212, 1213, 1240, 250, 252, 251, 260, 271};

        // List order matters: SelectedPropertySet indexes this list by the same number used for
        // SetNames. The second and third lists are copies of the earlier one with more IDs
        // appended.
        PropertySetList.Add(acquisitionProperties);
        PropertySetList.Add(integrationProperties);
        PropertySetList.Add(setupProperties);
        // The fourth entry is an empty list, so selecting index 3 yields no IDs.
        PropertySetList.Add([]);

        DefaultExpandedGroupList.Add("iXM::Capture Setup");
        DefaultExpandedGroupList.Add("iXM::Capture Status");

        //Make sure these always exist in _expandedGroups
        foreach (var group in DefaultExpandedGroupList)
        {
            // Default groups start expanded. Ordinal comparison makes names match only with exact
            // case.
            _expandedGroups.Add(group);
        }
    }

    //Link group
    public event Action SelectedIndexChangedEvent;

    public event Action<string, bool, object> GroupExpansionChangedEvent;

    public bool IsGroupExpanded(string groupName)
    {
        return _expandedGroups.Contains(groupName);
    }

    public void SetGroupExpanded(string groupName, bool isExpanded, object source)
    {
        if (string.IsNullOrEmpty(groupName))
        {
            return;
        }

        // HashSet Add and Remove report whether anything changed, so repeating a state raises no
        // event. The source is passed through so handlers can tell who made the change.
        var changed = isExpanded ? _expandedGroups.Add(groupName) : _expandedGroups.Remove(groupName);
        if (changed)
        {
            GroupExpansionChangedEvent?.Invoke(groupName, isExpanded, source);
        }
    }

    //Individual setting
    public bool SetSelectedIndex(int value)
    {
        // Returns false, with no event, for the current index or any value outside 0 to
        // SetNames.Count - 1. For example, 4 is rejected with four names.
        if (_selectedIndex != value && value < SetNames.Count && value >= 0)
        {
            _selectedIndex = value;
            SelectedSetName = SetNames[_selectedIndex];
            SelectedIndexChangedEvent?.Invoke();
            return true;
        }
        return false;
    }

    public int SelectedIndex => _selectedIndex;
    public string SelectedSetName { get; private set; }
    public List<string> SetNames { get; private set; }
    public List<uint> SelectedPropertySet => PropertySetList[_selectedIndex];
}

/*
 * Keeps named skins, each a list of resource dictionaries built from URI strings, and swaps them
 * in the application's merged resources. The constructor registers one skin and applies it.
 * Setting CurrentSkinName removes the active skin's dictionaries and then adds the new skin's.
 */
using P1Infrastructure.Logging;

namespace InSight.Resources.SkinManager;

internal class SkinManager
{
    readonly Dictionary<string, List<ResourceDictionary>> _skins;
    private string? _currentSkinName;

    public SkinManager(string skinName, List<string> resourceList)
    {
        _skins = new Dictionary<string, List<ResourceDictionary>>();

        AddSkin(skinName, resourceList);
        SetSkin(skinName);
    }

    void SetSkin(string skinName)
    {
        if (_currentSkinName == skinName) return;
        // Names already active or never registered return early and leave the loaded skin in
        // place.
        if (!_skins.ContainsKey(skinName)) return;

        // ReSharper disable once ConditionIsAlwaysTrueOrFalse
        // Leave the explicit null check.
        if (_currentSkinName != null)
        {
            // Removal matches the instances stored in _skins, which are the same ones added when
            // that skin was applied.
            foreach (var resource in _skins[_currentSkinName])
            {
                Application.Current.Resources.MergedDictionaries.Remove(resource);
                Logger.LogInformation($"Unload {resource}");
            }
        }

        foreach (var resource in _skins[skinName])
        {
            Application.Current.Resources.MergedDictionaries.Add(resource);
            Logger.LogInformation($"Load {resource}");
        }

        _currentSkinName = skinName;
    }

    public void AddSkin(string skinName, List<string> resourceList)
    {
        try
        {
            var resourceDictionaries = new List<ResourceDictionary>();
            foreach (var resource in resourceList)
            {
                var rd = new Uri(resource, UriKind.RelativeOrAbsolute);
                var res = new ResourceDictionary { Source = rd };
                resourceDictionaries.Add(res);
            }

            // A duplicate name or a failing URI or Source throws, so nothing of this skin is
            // registered.
            _skins.Add(skinName, resourceDictionaries);
        }
        catch (Exception)
        {
            Logger.LogInformation("Unable to load resources in skin {0}",skinName);
        }
      
    }

    public List<string> SkinNames
    {
        get { return [.. _skins.Keys]; }
    }

    public string CurrentSkinName
    {
        // Stays null if the constructor's skin failed to register.
        get => _currentSkinName!;
        set => SetSkin(value);
    }
}

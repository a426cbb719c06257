/*
 * Base of every entry in the settings tree (items, groups and sections) that gives each instance a
 * sequential id, a title and a computed visibility. Visibility combines an explicit flag, a filter
 * flag and the pair formed by an advanced-setting flag and a show-advanced switch. Each setter for
 * those flags also raises IsVisible, so bindings re-evaluate the combined result.
 */
using System;
using Caliburn.Micro;

namespace InSight.UiSettings
{    
    internal abstract class Settings2Item : PropertyChangedBase
    {
        /// <summary>
        /// This counter is static, so every subclass draws from one sequence, and the first
        /// instance gets Id 1.
        /// </summary>
        static UInt32 _idCounter = 0;
        
        bool _showAdvancedSetting = false;
        bool _isAdvancedSetting = false;
        bool _isFiltered = false;

        protected Settings2Item()
        {
            Id = ++_idCounter;
        }

        public virtual UInt32 Id { get; }
        public virtual UInt32 RefId { get; set; }

        string _title = "";
        public virtual string Title 
        { 
            get 
            { 
                return _title; 
            } 
            set
            {
                Set(ref _title, value);
            }
        }

        /// <summary>
        /// The base reports no height, and SettingsItemBase overrides it with the attached view's
        /// ActualHeight.
        /// </summary>
        public virtual double Height { get { return 0; } }

        bool _isVisible = true;

        /// <summary>
        /// An entry is hidden if it is explicitly hidden, filtered out, or marked advanced while
        /// advanced settings are off, so IsAdvancedSetting true with ShowAdvancedSettings false
        /// gives false even after IsVisible was set to true.
        /// </summary>
        public virtual bool IsVisible
        {
            get 
            {
                if(_isVisible == false)
                    return false;

                if (_isFiltered == true)
                    return false;

                if (_isAdvancedSetting == true && _showAdvancedSetting == false)
                    return false;
                
                return true; 
            }
            set 
            { 
                // Only the explicit flag is stored, so reading IsVisible right after setting it to
                // true can still return false.
                Set(ref _isVisible, value); 
            }
        }

        public bool IsFiltered
        {
            get
            {
                return _isFiltered;
            }
            set
            {
                Set(ref _isFiltered, value);
                NotifyOfPropertyChange(()=>IsVisible);
            }
        }

        public bool IsAdvancedSetting
        {
            get
            {
                return _isAdvancedSetting;
            }
            set 
            { 
                Set(ref _isAdvancedSetting, value); 
                NotifyOfPropertyChange(()=>IsVisible);
            }
        }

        public virtual bool ShowAdvancedSettings
        {
            get
            {
                return _showAdvancedSetting;
            }
            set 
            { 
                Set(ref _showAdvancedSetting, value); 
                NotifyOfPropertyChange(()=>IsVisible);
            }
        }
    }
}

/*
 * Wraps one histogram stage and its display name as a selectable list item. IsSelected raises
 * change notification only when its value actually changes. A change to selected also invokes the
 * callback passed at construction, so the owner can react to the choice.
 */
using System;
using Caliburn.Micro;
using P1.ImageSdk;

namespace InSight.UiMain.UiImageInfoView

{


    class HistogramStageItem : PropertyChangedBase
    {
        private readonly Action<HistogramStageItem> _onSelected;
        private bool _isSelected;

        public HistogramStageItem(HistogramStage stage, string name, Action<HistogramStageItem> onSelected)
        {
            Stage = stage;
            Name = name;
            _onSelected = onSelected;
        }

        public HistogramStage Stage { get; }
        public string Name { get; }

        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (_isSelected == value)
                    return;
                _isSelected = value;
                NotifyOfPropertyChange(() => IsSelected);
                if (_isSelected)
                    _onSelected?.Invoke(this);
            }
        }
    }
}

/*
 * Pairs a tab header and its content view model with the tab group fixed at construction.
 */
using Caliburn.Micro;

namespace InSight.UiAdjustmentTools
{
    internal class HistogramItem : PropertyChangedBase
    {
        public HistogramItem(TabGroup tabGroupNo)
        {
            TabGroupNo = tabGroupNo;
        }
        public string? Header { get; set; }
        public PropertyChangedBase? Content { get; set; }
        public TabGroup TabGroupNo { get; }
    }
}

/*
 * Provides a main-window page holding a thousand placeholder image entries, plus layout,
 * virtualization and scrolling settings. Each setting is a property that raises change
 * notification, so bindings follow edits. The constructor first builds a menu whose single
 * keyboard entry only logs, then fills Items. Each entry is an ImageWrapper carrying a name and
 * two messages, one of which turns to "Done" about three seconds after it is first read.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Caliburn.Micro;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1License;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.Window;
using WpfToolkit.Controls;

namespace InSight.UiMain.UiProtoTypeView;

internal class ProtoTypeViewModel : MainWindowContents
{
    private Orientation _orientation;
    private bool _stretchItems;
    private ScrollUnit _scrollUnit;
    private VirtualizationCacheLengthUnit _cacheUnit = VirtualizationCacheLengthUnit.Page;
    /// <summary>
    /// With the Page unit, a cache length of 1.0 keeps one page of realized items both before and
    /// after the visible area.
    /// </summary>
    private VirtualizationCacheLength _cacheLength = new(1.0);
    private VirtualizationMode _virtualizationMode = VirtualizationMode.Recycling;
    private Orientation _orientationGroupPanel = Orientation.Vertical;
    private SpacingMode _spacingMode = SpacingMode.Uniform;
    private double _scrollLineDelta = 16;
    /// <summary>
    /// Three line steps per wheel notch: 16 * 3 = 48 pixels, matching the item-based pair of 1 and
    /// 3 below.
    /// </summary>
    private double _mouseWheelDelta = 16 * 3;
    private int _scrollLineDeltaItem = 1;
    private int _mouseWheelDeltaItem = 3;
    private ScrollBarVisibility _horizontalScrollBarVisibility = ScrollBarVisibility.Auto;
    private ScrollBarVisibility _verticalScrollBarVisibility = ScrollBarVisibility.Auto;
    private Size _itemSize = Size.Empty;
    
    public ObservableCollection<ImageWrapper> Items { get; } = [];

    public ProtoTypeViewModel(string title, Action<string, List<KeyList>>? addLocalKeys, Action<string>? removeLocalKeys) :
        base(title, null, addLocalKeys, removeLocalKeys)
    {
        Menu = new P1WindowsFoundation.Window.Menu(title, this, null);
        // Bound to the D key with no modifier; choosing it only writes a debug log entry.
        Menu?.AddActionMenu(
            "Dummy",
            () =>
            {
                Logger.LogDebug("Dummy");
            },
            Key.D,
            ModifierKeys.None,
            "This explains what the menu does", null);
        
        // Names run from "Item 0" to "Item 999"; each Add raises its own collection change
        // notification.
        for (var i = 0; i < 1000; i++)
        {
            Items.Add(new ImageWrapper($"Item {i}"));
        }
    }

    /// <summary>
    /// Only logs; the sender argument is not read.
    /// </summary>
    public void OnOpenImage(object sender)
    {
        Logger.LogDebug("OnOpen");        
    }

    public void OnRemoveImage(object sender)
    {
        Logger.LogDebug("OnOpen");   
    }


    public Orientation Orientation
    {
        get => _orientation;
        set => Set(ref _orientation, value);
    }
    
    public Orientation OrientationGroupPanel
    {
        get => _orientationGroupPanel;
        set => Set(ref _orientationGroupPanel, value);
    }

    public VirtualizationCacheLengthUnit CacheUnit
    {
        get => _cacheUnit;
        set => Set(ref _cacheUnit, value);
    }

    public VirtualizationCacheLength CacheLength
    {
        get => _cacheLength;
        set => Set(ref _cacheLength, value);
    }

    public VirtualizationMode VirtualizationMode
    {
        get => _virtualizationMode;
        set => Set(ref _virtualizationMode, value);
    }

    public SpacingMode SpacingMode
    {
        get => _spacingMode;
        set => Set(ref _spacingMode, value);
    }
    
    public bool StretchItems
    {
        get => _stretchItems;
        set => Set(ref _stretchItems, value);
    }

    public ScrollUnit ScrollUnit
    {
        get => _scrollUnit;
        set
        {
            // Set returns true only when the value actually changed, so the two derived flags are
            // re-announced only then, not on every assignment.
            if (Set(ref _scrollUnit, value))
            {
                NotifyOfPropertyChange(nameof(IsScrollByPixel));
                NotifyOfPropertyChange(nameof(IsScrollByItem));
            }
        }
    }
    
    /// <summary>
    /// These two are computed from ScrollUnit; the ScrollUnit setter raises change notification
    /// for them, so bindings to them are refreshed.
    /// </summary>
    public bool IsScrollByPixel => ScrollUnit == ScrollUnit.Pixel;
    
    public bool IsScrollByItem => ScrollUnit == ScrollUnit.Item;

    public double ScrollLineDelta
    {
        get => _scrollLineDelta;
        set => Set(ref _scrollLineDelta, value);
    }

    public double MouseWheelDelta
    {
        get => _mouseWheelDelta;
        set => Set(ref _mouseWheelDelta, value);
    }

    public int ScrollLineDeltaItem
    {
        get => _scrollLineDeltaItem;
        set => Set(ref _scrollLineDeltaItem, value);
    }

    public int MouseWheelDeltaItem
    {
        get => _mouseWheelDeltaItem;
        set => Set(ref _mouseWheelDeltaItem, value);
    }

    public ScrollBarVisibility HorizontalScrollBarVisibility
    {
        get => _horizontalScrollBarVisibility;
        set => Set(ref _horizontalScrollBarVisibility, value);
    }

    public ScrollBarVisibility VerticalScrollBarVisibility
    {
        get => _verticalScrollBarVisibility;
        set => Set(ref _verticalScrollBarVisibility, value);
    }

    public Size ItemSize
    {
        get => _itemSize;
        set => Set(ref _itemSize, value);
    }
}

/// <summary>
/// Per-item data for the list; both messages start as "Loading...", which LazyMessage relies on to
/// detect its first read.
/// </summary>
internal class ImageWrapper : PropertyChangedBase
{
    private string _fileName;
    private string _message = "Loading...";
    private string _lazyMessage = "Loading...";

    public ImageWrapper(string fileName) {
        _fileName = fileName;
    }
    
    public string FileName
    {
        get => _fileName;
        set => Set(ref _fileName, value);
    }

    public string Message
    {
        get => _message;
        set => Set(ref _message, value);
    }

    public string LazyMessage
    {
        get
        {
            // After the delayed write, _lazyMessage holds "Done" and differs from _message, so
            // later reads return at once without scheduling anything.
            if (_lazyMessage != _message) return _lazyMessage;
            // Until then, each read starts a new 3000 ms delay whose continuation sets "Done".
            // Repeat reads within that window add more continuations, but Set with an unchanged
            // value raises no further notification. If Message is changed first, the two fields
            // differ, so "Loading..." is returned and no delay is ever started.
            Task.Delay(3000).ContinueWith(_ => Set(ref _lazyMessage, "Done"));
            return _lazyMessage;
        }
    }
}

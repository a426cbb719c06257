/*
 * Runs an interactive viewer for one raw image. Zoom, scroll, mouse and touch input become a crop
 * rectangle in image pixels, and the ProcessManager is asked to render that crop at the current
 * zoom. Results are shown with histograms, thumbnails, metadata text and white-balance picker
 * points. Setting CropUpdated, AdjustmentUpdated or TouchUpdated raises PropertyChanged, which
 * three Rx pipelines built in CreateObservables throttle or sample on the UI scheduler before they
 * crop, render, request a histogram or apply a pinch zoom. A pending-histogram flag sends the next
 * pipeline firing to a histogram render, and that render's callback then sets AdjustmentUpdated so
 * the crop image follows. AttachView must run before zoom and crop work, and fitting waits until
 * the view has a nonzero height and an image.
 */
using System;
using System.Collections.Generic;
using InSight.Definitions;
using InSight.EventGroups;
using P1WindowsFoundation.KeyboardManager;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reactive.Concurrency;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.ImageFiles;
using InSight.Process;
using InSight.Project;
using P1.ImageSdk;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.Window;
using Point = System.Windows.Point;
using Rectangle = System.Drawing.Rectangle;
using Menu = P1WindowsFoundation.Window.Menu;
using System.Globalization;

namespace InSight.UiMain.UiImageView;

/// <summary>
/// View model for one image pane. IViewAware hands it the ImageView, from which it keeps the scroll
/// viewer, frame grid, crop grid and crop image control that it drives directly; IDataEventHandler
/// delivers configuration and adjustment events. Most handlers assume AttachView has already stored
/// these controls.
/// </summary>
class ImageViewModel : MainWindowContents, IViewAware, IDataEventHandler
{
    /// <summary>
    /// Space reserved for scrollbars when fitting: CalcZoomLevelForOptimalFit subtracts it from
    /// both the width and the height before dividing by the image size.
    /// </summary>
    private const double kScrollbarDimension = 18.0;

    /// <summary>
    /// Displayed image size in pixels after orientation. InitializeImage replaces these defaults
    /// and swaps the metadata width and height for quarter-turn orientations; the frame grid is
    /// always sized as these values times ZoomLevel.
    /// </summary>
    public double ImageWidth { get; set; } = 640;
    public double ImageHeight { get; set; } = 480;
    /// <summary>
    /// Localized prefix that the ErrorMessage setter always puts in front of any detail text.
    /// </summary>
    public string ErrorText { get; set; } = Strings.Lookup("Generic", "An error occurred");

    /// <summary>
    /// Bounds for the adaptive throttle: UpdateThrottleTime clamps to 20–300 ms, and
    /// CreateObservables starts at 20 ms with CUDA and at 300 ms without.
    /// </summary>
    private const int kMinThrottleTimeMs = 20;
    private const int kMaxThrottleTimeMs = 300;
    private const double kThrottleFactor = 0.5; // we throttle a bit more than average process time
    /// <summary>
    /// Subscriptions of the crop, adjustment and touch pipelines; CreateObservables disposes and
    /// rebuilds all three.
    /// </summary>
    private IDisposable? _cropObservable;
    /// <summary>
    /// Read by the Rx timers each time a throttle or sample window starts, and written by
    /// UpdateThrottleTime from the render callback; volatile makes each write visible across these
    /// threads.
    /// </summary>
    private volatile int _throttleTimeMs = kMaxThrottleTimeMs;
    /// <summary>
    /// Set whenever CropUpdated or AdjustmentUpdated is set to UpdateHistogramAndImage, and cleared
    /// only in RequestHistogram. While it is set, either pipeline sends a histogram request instead
    /// of a crop render.
    /// </summary>
    private bool _isHistogramRequestPending = false;
    private IDisposable? _adjustmentObservable;
    private IDisposable? _touchObservable;
    /// <summary>
    /// Weight of the newest measurement in the moving average of render time; the older average
    /// keeps 0.7.
    /// </summary>
    private const double kProcessingTimeWeight = 0.3;
    /// <summary>
    /// Stopwatch timestamp of the latest crop request. It is accessed with Interlocked because the
    /// request and the completion callback can run on different threads. Zero means no request yet,
    /// and UpdateThrottleTime then does nothing.
    /// </summary>
    private long _cropRequestTimestamp = 0;
    private double _averageProcessingMs = 0;
    /// <summary>
    /// Captures the synchronization context of the constructing thread, so each pipeline runs its
    /// work on that thread. The object must therefore be built on a thread that has a context,
    /// normally the UI thread.
    /// </summary>
    private readonly IScheduler _uiScheduler = new SynchronizationContextScheduler(SynchronizationContext.Current!);

    /// <summary>
    /// Builds the menu, subscribes to configuration events and creates the pipelines. Subscriptions
    /// go through a DataEventDispatcher on the current dispatcher and carry the EventId values to
    /// HandleDataEvent. The adjustments group is optional: without it no white-balance or
    /// orientation events arrive, and WhiteBalancePicker reads as false.
    /// </summary>
    public ImageViewModel(string title, ProjectManager projectManager, ProcessManager processManager,
        UiConfigurationEventGroup uiConfigurationEventGroup, System.Action selectNextImageForView, System.Action selectPreviousImageForView,
        Action<string, List<KeyList>> addLocalKeys, Action<string> removeLocalKeys,
        ProgramOptions programOptions, AdjustmentsEventGroup? adjustmentsEventGroup = null)
        : base(title, null, addLocalKeys, removeLocalKeys)
    {
        _projectManager = projectManager;
        _processManager = processManager;
        _uiConfigurationEventGroup = uiConfigurationEventGroup;
        _adjustmentsEventGroup = adjustmentsEventGroup;


        Menu = new Menu(title, this);

        // The thumbnail, crop and original-image options appear only in test mode; the pixel
        // value, histogram normalization and zoom reset entries are always added.
        if (programOptions.IsTestMode)
        {
            Menu.AddOptionMenu("Show Thumbnail", "OptionShowThumbnail", Key.None, ModifierKeys.None);
            Menu.AddOptionMenu("Show Large Thumbnail", "OptionShowLargeThumbnail", Key.None, ModifierKeys.None);
            Menu.AddOptionMenu("Show Crop", "OptionShowCrop", Key.None, ModifierKeys.None);
            Menu.AddOptionMenu("Show Original Image", "OptionShowOriginalThumbnail", Key.O, ModifierKeys.None,
                "Show image with original processing settings");
            Menu.AddMenuSeparator();
        }

        Menu.AddOptionMenu("Show Pixel Value", "ShowPixelColor", Key.P, ModifierKeys.None,
            "Show pixel color values under the mouse");
        Menu.AddOptionMenu("Normalize Histogram", "NormalizeHistogram", Key.None, ModifierKeys.None,
            "Normalize each color curve individually in the histogram");

        Menu.AddActionMenu("Reset Zoom", ResetZoom);

        DataEventDispatcher eventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher,
            DispatcherPriority.Normal);
        _uiConfigurationEventGroup.IsCudaUsed.Subscribe(eventDispatcher, (int)EventId.kCudaChanged);
        _uiConfigurationEventGroup.ShowPixelColor.Subscribe(eventDispatcher, (int)EventId.kShowPixelColor);
        _uiConfigurationEventGroup.SelectedProcessRecipe.Subscribe(eventDispatcher,
            (int)EventId.kProcessRecipeChanged);
        _uiConfigurationEventGroup.NormalizeHistogram.Subscribe(eventDispatcher,
            (int)EventId.kNormalizeHistogramChanged);

        if (_adjustmentsEventGroup != null)
        {
            _adjustmentsEventGroup.WhiteBalancePicker.Subscribe(eventDispatcher, (int)EventId.kWhiteBalancePicker);
            _adjustmentsEventGroup.Orientation.Subscribe(eventDispatcher, (int)EventId.kOrientationChanged);
        }

        // Loads the convert settings before any pipeline exists, so the first crop request already
        // has a configuration.
        GetSelectedConvertConfig();

        // Context-menu zoom anchors start as _noPoint, with NaN coordinates, until a context menu
        // is opened.
        _contextMenuImagePoint = _noPoint;
        _contextMenuScrollPoint = _noPoint;

        // The pipelines start with the throttle that matches the current CUDA setting.
        CreateObservables(_uiConfigurationEventGroup.IsCudaUsed.Data);
    }

    /// <summary>
    /// Builds three pipelines on this object's own PropertyChanged event, each filtered to one
    /// property name. Earlier subscriptions are disposed first, so a rebuild never leaves two
    /// pipelines on the same name. This runs from the constructor and again on each CUDA change,
    /// and each time it resets the throttle to its starting value before render measurements adapt
    /// it.
    /// </summary>
    private void CreateObservables(bool isCudaUsed)
    {
        _cropObservable?.Dispose();
        _adjustmentObservable?.Dispose();
        _touchObservable?.Dispose();

        _throttleTimeMs = isCudaUsed ? kMinThrottleTimeMs : kMaxThrottleTimeMs;

        // Crop updates
        _cropObservable = Observable.FromEventPattern<PropertyChangedEventHandler, PropertyChangedEventArgs>(
                handler => PropertyChanged += handler,
                handler => PropertyChanged -= handler)
            .Where(e => e.EventArgs.PropertyName == nameof(CropUpdated))
            .Throttle(_ => Observable.Timer(TimeSpan.FromMilliseconds(_throttleTimeMs)))
            .ObserveOn(_uiScheduler)
            .Subscribe(_ =>
            {
                // Throttle restarts its timer on each CropUpdated change and reads _throttleTimeMs
                // anew each time, firing only after that much quiet, so a continuous scroll or
                // zoom gives one render at the end. A pending histogram comes first; its callback
                // then sets AdjustmentUpdated, and that pipeline renders the crop.
                if (_isHistogramRequestPending)
                {
                    RequestHistogram();
                    return;
                }

                // Without an attached view there is no scroll viewer to measure the crop from.
                if (_imageScrollViewer is null)
                    return;

                // The crop rectangle is recomputed from the scroll offsets before it is sent with
                // the render request, and the white-balance markers are then placed relative to
                // that same rectangle.
                FindCrop();
                RequestCropImage();
                UpdateWbPoints();
            });

        // Adjustment updates
        _adjustmentObservable = Observable.FromEventPattern<PropertyChangedEventHandler, PropertyChangedEventArgs>(
                handler => PropertyChanged += handler,
                handler => PropertyChanged -= handler)
            .Where(e => e.EventArgs.PropertyName == nameof(AdjustmentUpdated))
            .Sample(Observable.Defer(() => Observable.Timer(TimeSpan.FromMilliseconds(_throttleTimeMs)))
                .Repeat()) // At least _throttleTimeMs between
            .ObserveOn(_uiScheduler)
            .Subscribe(_ =>
            {
                // Sample emits the latest AdjustmentUpdated change once per window, and Defer
                // starts a new timer for each window so the current _throttleTimeMs applies.
                // Dragging an adjustment therefore renders at a steady rate instead of waiting for
                // the drag to stop.
                if (_isHistogramRequestPending)
                {
                    RequestHistogram();
                    return;
                }

                if (_imageScrollViewer is null)
                    return;

                // The crop rectangle is reused as it is, because adjustments do not move the view.
                // Setting CropUpdated afterwards also passes a change to the crop pipeline, which
                // renders again once the adjustments go quiet.
                RequestCropImage();
                CropUpdated = UpdateImage.UpdateImageOnly;
            });

        _touchObservable = Observable.FromEventPattern<PropertyChangedEventHandler, PropertyChangedEventArgs>(
                handler => PropertyChanged += handler,
                handler => PropertyChanged -= handler)
            .Where(e => e.EventArgs.PropertyName == nameof(TouchUpdated))
            .Throttle(TimeSpan.FromMilliseconds(30))
            .ObserveOn(_uiScheduler)
            .Subscribe(_ =>
            {
                // Pinch steps arrive with each manipulation delta; the fixed 30 ms throttle
                // applies only the last step of a burst, using the scale and anchors stored by
                // OnManipulationDelta.
                if (_imageScrollViewer is null)
                    return;

                TouchZoom();
            });
    }

    /// <summary>
    /// Stores the named controls of an ImageView and sizes the frame for the current zoom. The
    /// handler is attached and the event raised here, so ImageViewModelViewAttached runs within
    /// this call.
    /// </summary>
    public void AttachView(object view, object? context = null)
    {
        _imageView = view as ImageView;
        if (_imageView != null)
        {
            _imageScrollViewer = _imageView.ImageScrollViewer;
            _cropImageControl = _imageView.CropImageControl;
            _imageGrid = _imageView.ImageGrid;
            _imageFrame = _imageView.ImageFrame;
            _imageFrame.Width = ImageWidth * ZoomLevel;
            _imageFrame.Height = ImageHeight * ZoomLevel;
            _cropGrid = _imageView.CropGrid;
        }

        ViewAttached += ImageViewModelViewAttached;
        // Raised with null arguments, which the handler ignores.
        ViewAttached?.Invoke(this, null!);
    }

    private ImageView? _imageView;
    private ScrollViewer? _imageScrollViewer;
    private Grid? _imageFrame;
    private Grid? _imageGrid;
    private Grid? _cropGrid;
    private Image? _cropImageControl;
    /// <summary>
    /// Becomes true once the view has a nonzero size. InitialZoomAndScaleImage does nothing before
    /// that, and InitializeImage skips its refit.
    /// </summary>
    private bool _isUiReady = false;

    /// <summary>
    /// Removes itself, then fits the image at once when the view already has a height, or else
    /// waits for SizeChanged. When the view is not an ImageView, it returns before removing itself.
    /// </summary>
    private void ImageViewModelViewAttached(object? sender, ViewAttachedEventArgs e)
    {
        if (_imageView is null)
            return;

        ViewAttached -= ImageViewModelViewAttached!;

        if (_imageView.ActualHeight > 0)
        {
            _isUiReady = true;
            InitialZoomAndScaleImage();
            if (Image != null)
            {
                // Fitting sets ZoomLevel, but the setter only renders on a real change; requesting
                // the histogram and image here makes sure the first render happens.
                CropUpdated = UpdateImage.UpdateHistogramAndImage;
            }
        }
        else
        {
            _imageView.SizeChanged += _imageViewSizeChanged;
        }
    }

    /// <summary>
    /// Needs both a size change and an image. Only then does it fit, render and unsubscribe, so
    /// size changes that come before an image is set leave the handler attached.
    /// </summary>
    private void _imageViewSizeChanged(object sender, SizeChangedEventArgs e)
    {
        if (Image != null)
        {
            _isUiReady = true;
            InitialZoomAndScaleImage();
            CropUpdated = UpdateImage.UpdateHistogramAndImage;
            _imageView!.SizeChanged -= _imageViewSizeChanged;
        }
    }

    /// <summary>
    /// Fits the whole image with room for the scrollbars. For example, a 1000×700 control and the
    /// default 640×480 image give min(982/640, 682/480) = min(1.534, 1.421) = 1.421.
    /// </summary>
    private double CalcZoomLevelForOptimalFit(double controlWidth, double controlHeight)
    {
        double maxZoomWidth = (controlWidth - kScrollbarDimension) / ImageWidth;
        double maxZoomHeight = (controlHeight - kScrollbarDimension) / ImageHeight;

        return Math.Min(maxZoomWidth, maxZoomHeight);
    }

    /// <summary>
    /// Fits the image to the scroll viewer and makes that fit the lower zoom bound. Because
    /// ZoomLevel is already the new value when ScaleImage runs, its anchor math cancels out and
    /// both scroll offsets become zero. _isZoomed is cleared explicitly because the setter runs
    /// only when the value changes.
    /// </summary>
    private void InitialZoomAndScaleImage()
    {
        if (!_isUiReady)
            return;

        double width = _imageScrollViewer!.ActualWidth;
        double height = _imageScrollViewer.ActualHeight;
        ZoomLevel = _minZoomLevel = CalcZoomLevelForOptimalFit(width, height);
        _isZoomed = false;

        Point centerPoint = new Point(width / 2.0, height / 2.0);
        ScaleImage(ZoomLevel, centerPoint, centerPoint);
    }

    public override object? GetView(object? context = null)
    {
        return _imageView;
    }

    public event EventHandler<ViewAttachedEventArgs> ViewAttached = default!;

    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
        switch ((EventId)clientId)
        {
            case EventId.kProcessRecipeChanged:
            {
                // A recipe change is ignored until a raw image is open.
                if (_rawImage is not null)
                    UpdateConvertConfig();

                break;
            }

            case EventId.kWhiteBalancePicker:
            {
                // The picker flag lives in the adjustments group. This notifies bindings and
                // switches the cursor to a pen while picking and to a hand otherwise.
                NotifyOfPropertyChange(() => WhiteBalancePicker);
                if (WhiteBalancePicker)
                    MapCursor = Cursors.Pen;
                else
                    MapCursor = Cursors.Hand;

                break;
            }

            case EventId.kOrientationChanged:
            {
                // Orientation changes the displayed width and height and the thumbnail rotation,
                // so the whole image setup runs again.
                InitializeImage();
                break;
            }

            case EventId.kShowPixelColor:
            {
                // ShowPixelValue depends on ShowPixelColor, so both are raised.
                NotifyOfPropertyChange(nameof(ShowPixelColor));
                NotifyOfPropertyChange(nameof(ShowPixelValue));
                break;
            }

            case EventId.kNormalizeHistogramChanged:
            {
                NotifyOfPropertyChange(() => NormalizeHistogram);
                break;
            }

            case EventId.kCudaChanged:
                // Rebuilding the pipelines also resets the throttle to the starting value for the
                // new CUDA setting.
                CreateObservables(_uiConfigurationEventGroup.IsCudaUsed.Data);
                break;
        }
    }

    public void OnMouseEnter(object sender)
    {
        // Mouse entry is one point where a stale large thumbnail is refreshed; nothing is
        // requested unless the convert settings changed since the last request.
        UpdateLargeThumbnail();
    }

    /// <summary>
    /// Wheel zoom keeps the pixel under the cursor in place. Each notch scales by 1.1 or 0.9, never
    /// below the fit zoom, then snaps: with Shift to 1, 2 or 3 when within 5%, otherwise to whole
    /// levels at or above 100%.
    /// </summary>
    public void OnMouseWheel(MouseWheelEventArgs e)
    {
        Point controlPosition = e.GetPosition(_imageFrame);
        Point scrollPoint = e.GetPosition(_imageScrollViewer);

        double deltaFactor = (e.Delta > 0) ? 1.1 : 0.9;
        double newZoom = ZoomLevel * deltaFactor;
        if (newZoom < _minZoomLevel)
        {
            newZoom = _minZoomLevel;
        }

        if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
        {
            // Example with Shift: 1.85 × 1.1 = 2.035, which is within 0.102 of 2, so the zoom
            // becomes 2.
            double epsilon = 0.05 * newZoom;

            double[] presetZooms = [1.0, 2.0, 3.0]; // Add more as needed
            foreach (var preset in presetZooms)
            {
                if (Math.Abs(newZoom - preset) <= epsilon)
                {
                    newZoom = preset;
                    break;
                }
            }
        }
        else
        {
            // Snap to whole numbers.
            if (e.Delta > 0 && newZoom >= 1.0)
            {
                // Zooming in at or above 100% moves to the next whole level, so 1.5 goes to 2 and
                // 2.0 goes to 3, while 0.95 lands on 1.0 first. The 0.000001 tolerance keeps a
                // level like 1.9999999 counting as 2.
                newZoom = (ZoomLevel < (1.0 - 0.000001)) ? 1.0 : Math.Floor(ZoomLevel + 0.000001) + 1.0;
            }
            else if (e.Delta <= 0 && ZoomLevel > (1.0 + 0.000001))
            {
                // Zooming out above 100% drops to the previous whole level but never below 1, so
                // 2.5 goes to 2 and 2.0 goes to 1. Below 100% the plain 0.9 step applies, limited
                // by the fit zoom.
                newZoom = Math.Max(1.0, Math.Ceiling(ZoomLevel - 0.000001) - 1.0);
            }
        }

        // Wheel zoom is capped at 400%.
        if (newZoom > 4.0)
            newZoom = 4.0;

        // Skips the rescale when the level did not change, for example at the fit or 400% bounds,
        // so the crop image is not cleared and an identical render is not requested.
        if (Math.Abs(newZoom - ZoomLevel) > 0.000001)
        {
            ScaleImage(newZoom, controlPosition, scrollPoint);
        }

        // Marked handled so the wheel event is not routed further.
        e.Handled = true;
    }

    public void OnMouseDown(object sender, MouseEventArgs e)
    {
        UIElement element = sender as UIElement;
        _isMouseDown = true;
        _mouseDownPosition = e.GetPosition(element);

        // Double click must start not too far away from the previous one
        Point clickPosition = e.GetPosition(_imageFrame);
        var now = DateTime.Now;
        // A second press within the system double-click time, and within the system drag distance
        // of the first press, counts as a double click. The stored click is then cleared, so a
        // third press starts a new pair instead of forming another double click.
        if ((now - _lastClickTime).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime
            && Math.Abs(clickPosition.X - _lastClickPosition.X) <= SystemParameters.MinimumHorizontalDragDistance
            && Math.Abs(clickPosition.Y - _lastClickPosition.Y) <= SystemParameters.MinimumVerticalDragDistance)
        {
            OnDoubleClick(e);
            _lastClickTime = DateTime.MinValue;
            _lastClickPosition = default;
        }
        else
        {
            _lastClickTime = now;
            _lastClickPosition = clickPosition;
            e.Handled = false;
        }

        // Start point for panning; OnMouseMove scrolls by the distance from here.
        _mouseDownPoint = e.GetPosition(_imageScrollViewer);

        if (WhiteBalancePicker)
        {
            // While picking white balance, the element captures the mouse so moves and the release
            // are still received outside it.
            element?.CaptureMouse();
        }
    }

    public void OnMouseUp(object sender, MouseButtonEventArgs e)
    {
        if (_isMouseDown)
        {
            _isMouseDown = false;

            UIElement element = sender as UIElement;
            element?.ReleaseMouseCapture();

            // A release that ends a double click adds no point. Points are taken at the press
            // position, not the release, and converted to raw image pixels.
            if (WhiteBalancePicker && e.ClickCount != 2)
            {
                Point rawCoords = GetRawImageCoordinatesForWB(_mouseDownPosition);

                if (!_move)
                {
                    // At most five points are kept; a press that would add a sixth shows a message
                    // instead.
                    if (WbItemsRaw.Count == 5)
                    {
                        PopupMessage.Show(MessageNumber.NoMessageNumber, "White Balance", "You can only have 5 points.\nRemove a point to add a new");
                    }
                    else
                    {
                        WbItemsRaw.Add(new RectItem()
                        {
                            Height = 10,
                            Width = 10,
                            X = rawCoords.X,
                            Y = rawCoords.Y,
                            IsVisible = Visibility.Visible
                        });

                        UpdateWbPoints();
                        OnPickerPressed?.Invoke(WbItemsRaw);
                    }
                }
                else
                {
                    // After a drag the moved point is already in WbItemsRaw, so listeners are only
                    // told of the new list.
                    OnPickerPressed?.Invoke(WbItemsRaw);
                }
            }

            _move = false;
        }
    }

    public void OnMouseMove(object sender, MouseEventArgs e)
    {
        UIElement element = sender as UIElement;
        // Left-drag pans when not picking: the offsets move opposite to the mouse, and storing the
        // new position each time makes each move scroll only by its own delta. For example, a 10
        // px move to the right lowers HorizontalOffset by 10.
        if (e.LeftButton == MouseButtonState.Pressed && _isMouseDown && !WhiteBalancePicker)
        {
            Point mouseDownPosition2 = e.GetPosition(_imageScrollViewer);
            if (_imageScrollViewer is not null)
            {
                _imageScrollViewer.ScrollToVerticalOffset(_imageScrollViewer.VerticalOffset -
                                                          (mouseDownPosition2.Y - _mouseDownPoint.Y));
                _imageScrollViewer.ScrollToHorizontalOffset(_imageScrollViewer.HorizontalOffset -
                                                            (mouseDownPosition2.X - _mouseDownPoint.X));
            }

            _mouseDownPoint = mouseDownPosition2;
        }
        else if (WhiteBalancePicker && _isMouseDown)
        {
            _mouseDownPosition = e.GetPosition(element);
            Point pos = GetRawImageCoordinatesForWB(_mouseDownPosition);
            // Moves outside the scroll viewer are ignored, and returning here also skips the pixel
            // readout below.
            if (_mouseDownPosition.X < 0 || _mouseDownPosition.X > _imageScrollViewer.ActualWidth ||
                _mouseDownPosition.Y < 0 || _mouseDownPosition.Y > _imageScrollViewer.ActualHeight)
            {
                return;
            }
            else
            {
                // A point counts as grabbed when the cursor lies within 100 raw pixels of it on
                // both axes, and the first such point moves to the cursor. The list is rebuilt
                // from MoveWBPoint, sorted by X with exact duplicates removed, and _move tells
                // OnMouseUp that this press was a drag.
                if (WbItemsRaw.Any(p => pos.X < p.X + 100 && pos.X > p.X - 100 && pos.Y < p.Y + 100 && pos.Y > p.Y - 100))
                {
                    var t = WbItemsRaw.FirstOrDefault(p =>
                        pos.X < p.X + 100 && pos.X > p.X - 100 && pos.Y < p.Y + 100 && pos.Y > p.Y - 100);
                    if (t != null)
                    {
                        var coord = MoveWBPoint(pos, new Point(t.X, t.Y));
                        WbItemsRaw.Clear();
                        foreach (var point in coord)
                        {
                            WbItemsRaw.Add(new RectItem()
                            {
                                Height = 10,
                                Width = 10,
                                X = point.X,
                                Y = point.Y,
                                IsVisible = Visibility.Visible
                            });
                        }

                        _move = true;

                        UpdateWbPoints();
                    }
                }
            }
        }

        // Get pixel color position
        if (_cropImageControl is not null)
        {
            // The readout uses the position inside the rendered crop image control.
            Point mousePosition = e.GetPosition(_cropImageControl);
            SetPixelColor((int)mousePosition.X, (int)mousePosition.Y);
        }
    }

    /// <summary>
    /// Last press, move or context-click position relative to the sending element; adding, moving
    /// and removing white-balance points all convert it to raw pixels.
    /// </summary>
    private Point _mouseDownPosition;

    /// <summary>
    /// Enhanced touch down event using multiple tap detection for zoom toggle
    /// </summary>
    public void OnTouchDown(object sender, TouchEventArgs e)
    {
        Point mousePAosition = e.GetTouchPoint(sender as IInputElement).Position;
        _mouseDownPosition = mousePAosition;

        Point clickPosition = e.GetTouchPoint(_imageFrame).Position;
        var now = DateTime.Now;
        // Touch allows three times the system double-click time and drag distance. A second tap
        // toggles the zoom: above 50% it returns to the fit view, otherwise it zooms to 100%
        // around the tap.
        if ((now - _lastClickTime).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime * 3
            && Math.Abs(clickPosition.X - _lastClickPosition.X) <= SystemParameters.MinimumHorizontalDragDistance * 3
            && Math.Abs(clickPosition.Y - _lastClickPosition.Y) <= SystemParameters.MinimumVerticalDragDistance * 3)
        {
            Point clickPos = e.GetTouchPoint(_imageFrame).Position;
            Point scrollPoint = e.GetTouchPoint(_imageScrollViewer).Position;
            if (_zoomLevel > 0.5)
            {
                ResetZoom();
            }
            else
            {
                ScaleImage(1.0, clickPos, scrollPoint);
            }

            _lastClickTime = DateTime.MinValue;
            _lastClickPosition = default;
        }
        else
        {
            Logger.LogDebug("Click");
            _lastClickTime = now;
            _lastClickPosition = clickPosition;
            e.Handled = false;
        }

        // Pan start for OnManipulationDelta.
        _mouseDownPoint = e.GetTouchPoint(_imageScrollViewer).Position;
    }

    /// <summary>
    /// Last two-finger delta and the anchor positions. OnManipulationDelta writes them and
    /// TouchZoom reads them later on the UI scheduler.
    /// </summary>
    private ManipulationDelta _oldDelteManipulation;
    private Point _scrollPoint;
    private Point _imagePoint;

    private void TouchZoom()
    {
        // The magnitude of a Scale vector of (1,1), a drag without pinching, is about 1.414 and
        // keeps the zoom. A pinch that grows the scale rounds above 1.414 and zooms in by 1.1; one
        // that shrinks it rounds below and zooms out by 0.9.
        double deltaFactor = Math.Round(_oldDelteManipulation.Scale.Length, 3) switch { < 1.414 => 0.9, > 1.414 => 1.1, _ => 1.0 };
        // The zoom stays between the fit zoom and 400%, as for the wheel, but without snapping to
        // whole levels.
        double newZoom = ZoomLevel * deltaFactor;
        if (newZoom < _minZoomLevel)
            newZoom = _minZoomLevel;

        if (newZoom > 4.0)
            newZoom = 4.0;

        // As for the wheel, no rescale when the zoom did not change.
        if (Math.Abs(newZoom - ZoomLevel) > 0.000001)
            ScaleImage(newZoom, _imagePoint, _scrollPoint);
    }

    public void OnManipulationDelta(object sender, ManipulationDeltaEventArgs e)
    {
        // Two touch points mean a pinch. The scale and the first finger's positions are stored and
        // TouchUpdated is raised, so the zoom happens in the throttled pipeline rather than on
        // each delta.
        if (e.Manipulators.Count() == 2 )
        {
            TouchUpdated = true;
            _scrollPoint = e.Manipulators.FirstOrDefault().GetPosition(_imageScrollViewer);
            _imagePoint = e.Manipulators.FirstOrDefault().GetPosition(_imageFrame);
            _oldDelteManipulation = e.DeltaManipulation;
            e.Handled = true;
            return;
        }
        
        // One finger pans like a mouse drag, starting from the point stored by OnTouchDown.
        Point mouseDownPosition2 = e.Manipulators.FirstOrDefault().GetPosition(_imageScrollViewer);
        if (_imageScrollViewer is not null)
        {
            _imageScrollViewer.ScrollToVerticalOffset(_imageScrollViewer.VerticalOffset -
                                                      (mouseDownPosition2.Y - _mouseDownPoint.Y));
            _imageScrollViewer.ScrollToHorizontalOffset(_imageScrollViewer.HorizontalOffset -
                                                        (mouseDownPosition2.X - _mouseDownPoint.X));
        }

        _mouseDownPoint = mouseDownPosition2;
    }

    public void OnManipulationStarting(object sender, ManipulationStartingEventArgs e)
    {
        // Positions reported during the manipulation are taken relative to the scroll viewer.
        e.ManipulationContainer = _imageScrollViewer;
        e.Handled = true;
    }

    /// <summary>
    /// Reads one pixel of the rendered crop image. The byte count rounds bits up, so Rgb24 gives
    /// (24 + 7) / 8 = 3 bytes, read as R, G and B in order. Any other format, a position outside
    /// the image or no image clears the strings. All dependent properties are raised on every call.
    /// </summary>
    private void SetPixelColor(int x, int y, bool valid=true)
    {
        bool isValid = false;
        if (_cropImageSource != null && x >= 0 && x < _cropImageSource.Width && y >= 0 && y < _cropImageSource.Height)
        {
            int pixelSize = (_cropImageSource.Format.BitsPerPixel + 7) / 8;
            byte[] pixelData = new byte[pixelSize]; // Holds color data
            
            Int32Rect rect = new Int32Rect(x, y, 1, 1);
            _cropImageSource.CopyPixels(rect, pixelData, pixelSize, 0);

            if (_cropImageSource.Format == PixelFormats.Rgb24)
            {
                isValid = true;
                PixelColorR = $"{pixelData[0]}";
                PixelColorG = $"{pixelData[1]}";
                PixelColorB = $"{pixelData[2]}";
            }
        }

        if (!isValid)
        {
            PixelColorR = "";
            PixelColorG = "";
            PixelColorB = "";
        }

        IsPixelColorValid = isValid;
        NotifyOfPropertyChange(nameof(IsPixelColorValid));
        NotifyOfPropertyChange(nameof(ShowPixelValue));
        NotifyOfPropertyChange(nameof(PixelColorR));
        NotifyOfPropertyChange(nameof(PixelColorG));
        NotifyOfPropertyChange(nameof(PixelColorB));
    }
    
    /// <summary>
    /// With Shift, a double click steps between 200% and 400%: at 200% (within 0.01) it goes to
    /// 400%, and from any other level to 200%. Without Shift it toggles like a touch double tap.
    /// </summary>
    public void OnDoubleClick(MouseEventArgs e)
    {
        Point clickPosition = e.GetPosition(_imageFrame);
        Point scrollPoint = e.GetPosition(_imageScrollViewer);
        if ((System.Windows.Input.Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
        {
            if (Math.Abs(_zoomLevel - 2.0) < 0.01)
                ScaleImage(4.0, clickPosition, scrollPoint);
            else
                ScaleImage(2.0, clickPosition, scrollPoint);
            return;
        }

        if (_zoomLevel > 0.5)
        {
            ResetZoom();
        }
        else
        {
            ScaleImage(1.0, clickPosition, scrollPoint);
        }
    }

    /// <summary>
    /// Size, and therefore zoom, should be automatically adjusted on new max screen size, only if user is not manually zoomed in.
    /// </summary>
    public void OnScrollViewerSizeChanged(object sender, SizeChangedEventArgs eventArgs)
    {
        SetZoomLevel();
    }

    /// <summary>
    /// Recomputes the fit zoom from the view size. When the user had not zoomed past the fit, or
    /// the new fit exceeds the current zoom, the view refits. The stored scroll offsets are then
    /// reapplied and the crop recomputed.
    /// </summary>
    private void SetZoomLevel()
    {
        _minZoomLevel = CalcZoomLevelForOptimalFit(_imageView!.ActualWidth, _imageView.ActualHeight);
        if (ZoomLevel <= _minZoomLevel || !_isZoomed)
            ResetZoom();

        _imageScrollViewer!.ScrollToHorizontalOffset(_scrollX);
        _imageScrollViewer.ScrollToVerticalOffset(_scrollY);
        FindCrop();
    }

    /// <summary>
    /// Set scrollviewer position from left and top
    /// </summary>
    public void SetCropTopLeft(double x, double y)
    {
        // The clamped values are kept in _scrollX and _scrollY, which SetZoomLevel reapplies after
        // a resize.
        _scrollX = Math.Clamp(x, 0, _imageScrollViewer!.Width - _imageScrollViewer.ScrollableWidth);
        _scrollY = Math.Clamp(y, 0, _imageScrollViewer.Height - _imageScrollViewer.ScrollableHeight);
        _imageScrollViewer.ScrollToHorizontalOffset(_scrollX);
        _imageScrollViewer.ScrollToVerticalOffset(_scrollY);
    }

    /// <summary>
    /// Size, and therefore offset, changed.
    /// </summary>
    public void OnScrollChanged(object sender, object eventArgs)
    {
        // Recomputes the crop at once, so markers and preview listeners see the new rectangle,
        // while the render itself waits for the crop pipeline's throttle.
        FindCrop();
        OnUpdatePreview?.Invoke();
        UpdateWbPoints();

        CropUpdated = UpdateImage.UpdateImageOnly;
    }

    public void ScrollViewerLoaded(ScrollViewer source)
    {
        // Makes the corner between the two scrollbars transparent; when the template has no part
        // named Corner, nothing changes.
        System.Windows.Shapes.Rectangle? corner = source.Template.FindName("Corner", source) as System.Windows.Shapes.Rectangle;
        if (corner is not null)
        {
            corner.Fill = Brushes.Transparent;
        }
    }

    /// <summary>
    /// Reloads the selected recipe and asks for both histogram and image through the adjustment
    /// pipeline.
    /// </summary>
    public void UpdateConvertConfig()
    {
        GetSelectedConvertConfig();

        AdjustmentUpdated = UpdateImage.UpdateHistogramAndImage;
    }

    /// <summary>
    /// Falls back to a default configuration when no recipe is selected, the recipe has no
    /// serialized settings, fastest is set, or deserialization throws; a failure is only logged. In
    /// each case the large thumbnail is marked out of date and refreshed right away if a raw image
    /// is open.
    /// </summary>
    private void GetSelectedConvertConfig(bool fastest = false)
    {
        ProcessRecipe selectedProcessRecipe = _uiConfigurationEventGroup.GetSelectedProcessRecipe();
        if ((selectedProcessRecipe is null || selectedProcessRecipe.ConvertConfigSerialized == null) || fastest)
        {
            _convertConfig = CreateConvertConfig();
        }
        else
        {
            try
            {
                ConvertConfig convertConfig =
                    ConvertConfig.Deserialize(selectedProcessRecipe.ConvertConfigSerialized!);
                _convertConfig = convertConfig.Clone();
            }
            catch (Exception e)
            {
                Logger.LogWarning("Unable to open ConvertConfig. Exception: " + e.Message);
                _convertConfig = CreateConvertConfig();
            }
        }

        _isConvertConfigDirty = true;
        UpdateLargeThumbnail();
    }


    private void ScaleImage(double newZoomLevel, Point centerPoint, Point scrollPoint)
    {
        // The current crop bitmap belongs to the old scale, so it is cleared before the frame
        // changes size.
        CropImageSource = null;
        // centerPoint is in frame coordinates at the old zoom and scrollPoint is in viewer
        // coordinates, and the offset keeps the same image pixel under scrollPoint. For example,
        // at zoom 1 with centerPoint (400, 300) and scrollPoint (200, 150), zooming to 2 puts that
        // pixel at (800, 600), so the offsets become (600, 450).
        Point imagePosition =
            new Point(centerPoint.X / ZoomLevel, centerPoint.Y / ZoomLevel); // real position in the image
        _imageFrame!.Width = ImageWidth * newZoomLevel;
        _imageFrame.Height = ImageHeight * newZoomLevel;
        Point centeredWithRoundTrip = new Point(imagePosition.X * newZoomLevel, imagePosition.Y * newZoomLevel);
        double scaledX = centeredWithRoundTrip.X - scrollPoint.X;
        double scaledY = centeredWithRoundTrip.Y - scrollPoint.Y;
        // Negative offsets, which occur when the anchor is near the top-left, are clamped to 0.
        scaledX = Math.Max(scaledX, 0);
        scaledY = Math.Max(scaledY, 0);
        _scrollX = scaledX;
        _scrollY = scaledY;
        _imageScrollViewer!.ScrollToHorizontalOffset(scaledX);
        _imageScrollViewer.ScrollToVerticalOffset(scaledY);

        // Set last so that the setter's render request follows the new frame size and offsets.
        ZoomLevel = newZoomLevel;
    }

    public void ResetZoom()
    {
        InitialZoomAndScaleImage();
    }
    
    /// <summary>
    /// A second call while the test runs clears the flag, and the loop restores the original zoom
    /// at its next iteration.
    /// </summary>
    public void StartTest()
    {
        if (_isTestRunning)
        {
            _isTestRunning = false;
            return;
        }
        
        _ = RunTestAsync();
    }

    /// <summary>
    /// Steps through the listed zoom levels every 350–500 ms. It assigns the field directly, which
    /// bypasses the setter's render and bookkeeping, and raises CropUpdated through Test so the
    /// crop pipeline renders at that level. When the list runs out, it restores the original zoom
    /// through the property and ends; the finally block also restores it on every exit.
    /// </summary>
    private async Task RunTestAsync()
    {
        _isTestRunning = true;
        double originalZoomLevel = ZoomLevel;
        
        // Known pairs that produce the same crop size
        List<double> zoomLevels = [
            0.14910079464659137,
            0.14272271016311167,
            0.1411543287327478,
            0.1349853617733166,
            0.13216227519866164,
            0.13205771643663738,
            0.10939389430672368,
            0.159748635470313
        ];

        try
        {
            for (int i = 0; i < 250; i++)
            {
                if (!_isTestRunning)
                {
                    ZoomLevel = originalZoomLevel;
                    return;
                }
                    
                if (i >= 0 && i < zoomLevels.Count)
                {
                    _zoomLevel = zoomLevels[i];
                }
                else
                {
                    double maxDevision = Random.Shared.NextDouble() * originalZoomLevel / 2;
                    _zoomLevel = originalZoomLevel - maxDevision;
                    ZoomLevel = originalZoomLevel;
                    return;
                }
                
                Test();
                await Task.Delay(Random.Shared.Next(350, 501));
            }
        }
        finally
        {
            _isTestRunning = false;
            ZoomLevel = originalZoomLevel;
        }
    }

    public void Test()
    {
        // Raises the CropUpdated change without changing its value, which is enough to start the
        // crop pipeline.
        NotifyOfPropertyChange(() => CropUpdated);
    }
    
    /// <summary>
    /// Converts the scroll state to image pixels. For example, offsets (600, 450) at zoom 2 in an
    /// 800×600 viewer over a larger frame give the crop (300, 225, 400, 300). When the frame is
    /// smaller than the viewer, the spare space is left out, so a 1000 px viewer over a 640 px
    /// frame at zoom 1 gives a width of 640.
    /// </summary>
    private void FindCrop()
    {
        double scrollbarX = Math.Max(0, _imageScrollViewer!.ActualWidth - _imageFrame!.ActualWidth);
        double scrollbarY = Math.Max(0, _imageScrollViewer.ActualHeight - _imageFrame.ActualHeight);
        _crop.X = (int)Math.Round(_imageScrollViewer.HorizontalOffset / _zoomLevel);
        _crop.Y = (int)Math.Round(_imageScrollViewer.VerticalOffset / _zoomLevel);
        _crop.Width = (int)Math.Round((_imageScrollViewer.ActualWidth - scrollbarX) / _zoomLevel);
        _crop.Height = (int)Math.Round((_imageScrollViewer.ActualHeight - scrollbarY) / _zoomLevel);

        // Could happen during exit
        _crop.X = Math.Max(0, _crop.X);
        _crop.Y = Math.Max(0, _crop.Y);
        _crop.Width = Math.Max(0, _crop.Width);
        _crop.Height = Math.Max(0, _crop.Height);
    }

    /// <summary>
    /// Places the crop grid over the region that the crop covers, using margins in frame pixels.
    /// For example, crop X 300 and width 400 at zoom 2 on a 640 px image give a left margin of 600
    /// and a right margin of (640 − 400 − 300) × 2 = −120, clamped to 0.
    /// </summary>
    private void MoveCrop()
    {
        Thickness margin = _cropGrid!.Margin;
        margin.Left = Math.Max(0, _crop.Left * _zoomLevel);
        margin.Right = Math.Max(0, (ImageWidth - _crop.Width - _crop.Left) * _zoomLevel);
        margin.Top = Math.Max(0, _crop.Top * _zoomLevel);
        margin.Bottom = Math.Max(0, (ImageHeight - _crop.Height - _crop.Top) * _zoomLevel);
        _cropGrid.Margin = margin;

        UpdateWbPoints();
    }

    private void OnNewCropImage(BitmapSource bitmapSource, object? tag, double scale, Histogram? histogram,
        string message)
    {
        // Runs before the UI dispatch, so the throttle adapts from the moment the render returns.
        UpdateThrottleTime();

        Execute.OnUIThread(() =>
        {
            // A result is discarded when the crop has moved since the request, compared by hash
            // code, or when its scale differs from the current zoom by 0.02 or more. In the scale
            // case the crop grid is still repositioned.
            if (tag is Rectangle)
            {
                if (((Rectangle)tag).GetHashCode() != _crop.GetHashCode())
                {
                    Logger.LogDebug("Different crop - discard");
                    return; // Will be handled by another call
                }
            }

            if (Math.Abs(scale - _zoomLevel) < 0.02)
            {
                CropImageSource = bitmapSource;
            }
            else
            {
                Logger.LogDebug($"Throw away crop, scale={scale:F2} zoom:{_zoomLevel:F2}");
            }
            
            MoveCrop();

        });

        // A null bitmap signals failure, and the message then becomes the detail text of
        // ErrorMessage.
        if (bitmapSource == null)
        {
            HasImage = false;
            ErrorMessage = message;
        }
        else
        {
            HasImage = true;
            ErrorMessage = "";
        }

        // The first result, successful or not, also requests the default-settings thumbnail once.
        if (_isFirst)
        {
            RequestInitialThumbnails();
            _isFirst = false;
        }
    }

    /// <summary>
    /// Renders the whole image at 10%, using a clone with the crop reset and the second raw image
    /// that carries the histogram request, for the selected stage and the output-image stage. It
    /// returns without clearing the pending flag when no image is loaded.
    /// </summary>
    private void RequestHistogram()
    {
        if (_rawImageHistogram == null)
            return;

        _isHistogramRequestPending = false;

        ConvertConfig convertConfig = _convertConfig.Clone();
        convertConfig.ResetCrop();
        convertConfig.SetOutputScale(0.1); // Less work

        _processManager.ProcessToBitmapSource(_rawImageHistogram, convertConfig, OnNewHistogram, null,
            new List<HistogramStage> { _histogramStage, HistogramStage.OutputImage }
        );
    }

    /// <summary>
    /// Prefers the histogram of the selected stage and falls back to the output image. Setting
    /// AdjustmentUpdated to UpdateImageOnly afterwards renders the crop, which the pipelines
    /// skipped while the histogram was pending.
    /// </summary>
    private void OnNewHistogram(BitmapSource bitmapSource, object? tag, double scale,
        HistogramBundle? histogramBundle, string message)
    {
        Execute.OnUIThread(() =>
        {
            Histogram? histogram = null;
            if (histogramBundle != null && !histogramBundle.TryGetHistogram(_histogramStage, out histogram))
                histogramBundle.TryGetHistogram(HistogramStage.OutputImage, out histogram);
            OnUpdateHistogram?.Invoke(histogram);
            OnUpdateHistogramBundle?.Invoke(histogramBundle);

            AdjustmentUpdated = UpdateImage.UpdateImageOnly;
        });
    }

    private void OnNewLargeThumbnail(BitmapSource bitmapSource, object? tag, double scale, Histogram? histogram,
        string message)
    {
        Execute.OnUIThread(() => { LargeThumbnailImageSource = bitmapSource; });
    }

    /// <summary>
    /// Applies the same 0.02 scale check as the crop image, so a thumbnail made for an earlier zoom
    /// is dropped.
    /// </summary>
    private void OnNewOriginalThumbnail(BitmapSource bitmapSource, object? tag, double scale, Histogram? histogram,
        string message)
    {
        Execute.OnUIThread(() =>
        {
            if (Math.Abs(scale - _zoomLevel) < 0.02)
            {
                OriginalThumbnailImageSource = bitmapSource;
            }
            else
            {
                Logger.LogDebug($"Original: Throw away crop, scale={scale:F2} zoom:{_zoomLevel:F2}");
            }
        });
    }

    /// <summary>
    /// Sends at most one large-thumbnail request per configuration change: the flag set by the
    /// config loaders is cleared before the request. Callers such as mouse entry and marker updates
    /// may call this often.
    /// </summary>
    private void UpdateLargeThumbnail()
    {
        if (false == _isConvertConfigDirty)
            return;

        _isConvertConfigDirty = false;
        RequestLargeThumbnail();
    }

    /// <summary>
    /// Renders the current crop at the current zoom with a clone of the active settings. The crop
    /// travels as the tag so OnNewCropImage can tell whether the view has moved meanwhile, and the
    /// timestamp feeds UpdateThrottleTime.
    /// </summary>
    private void RequestCropImage()
    {
        if (_rawImage == null)
            return;

        ConvertConfig convertConfig = _convertConfig.Clone();
        Console.WriteLine($"Requesting crop image with ZoomLevel={ZoomLevel}");
        convertConfig.SetOutputScale(ZoomLevel);
        convertConfig.SetCrop(_crop.X, _crop.Y, _crop.Width, _crop.Height);
        
        Interlocked.Exchange(ref _cropRequestTimestamp, Stopwatch.GetTimestamp());
        
        _processManager.ProcessToBitmapSource(_rawImage, convertConfig, OnNewCropImage, _crop);
    }

    /// <summary>
    /// We keed track of the average processing time and use it to set the throttle time.
    /// </summary>
    private void UpdateThrottleTime()
    {
        long requestTimestamp = Interlocked.Read(ref _cropRequestTimestamp);
        if (requestTimestamp == 0)
            return;

        // For example, a first render of 200 ms sets the average to 200 and the throttle to 100
        // ms. A following 100 ms render gives 200 × 0.7 + 100 × 0.3 = 170 and a throttle of 85 ms.
        // Results outside 20–300 ms are clamped.
        double elapsedMs = (Stopwatch.GetTimestamp() - requestTimestamp) * 1000.0 / Stopwatch.Frequency;
        _averageProcessingMs = _averageProcessingMs <= 0
            ? elapsedMs
            : _averageProcessingMs * (1.0 - kProcessingTimeWeight) + elapsedMs * kProcessingTimeWeight;

        //we halven so we keep refreshing
        int rawThrottle = (int)Math.Round(_averageProcessingMs * kThrottleFactor);
        _throttleTimeMs = Math.Clamp(rawThrottle, kMinThrottleTimeMs, kMaxThrottleTimeMs);

        // _lastLogTime is static, so the five-second log interval is shared by all instances.
        if ((DateTime.Now - _lastLogTime).TotalSeconds > 5)
        {
            Logger.LogDebug($"Throttle time: {_throttleTimeMs} ms");
            _lastLogTime = DateTime.Now;
        }
    }

    private void RequestLargeThumbnail()
    {
        if (_rawImage == null)
            return;

        // Quarter-scale render of the whole image with the active settings.
        ConvertConfig convertConfig = _convertConfig.Clone();
        convertConfig.SetOutputScale(0.25);

        Logger.LogDebug("Request large thumbnail");
        _processManager.ProcessToBitmapSource(_rawImage, convertConfig, OnNewLargeThumbnail);
    }

    private void RequestOriginalThumbnail()
    {
        if (_rawImage == null)
            return;
        // Uses default settings with the active orientation at the current zoom. _oldZoom records
        // that zoom so the option setter can skip an identical request.
        ConvertConfig convertConfig = CreateConvertConfig();
        convertConfig.SetOutputScale(ZoomLevel);
        convertConfig.Orientation = _convertConfig.Orientation;
        _processManager.ProcessToBitmapSource(_rawImage, convertConfig, OnNewOriginalThumbnail);
        _oldZoom = ZoomLevel;
    }

    private void RequestInitialThumbnails()
    {
        if (_rawImage == null)
            return;

        // Default settings at the current zoom and crop; the result also goes to
        // OriginalThumbnailImageSource.
        ConvertConfig convertConfig = CreateConvertConfig();
        convertConfig.SetOutputScale(ZoomLevel);
        convertConfig.SetCrop(_crop.X, _crop.Y, _crop.Width, _crop.Height);
        _processManager.ProcessToBitmapSource(_rawImage, convertConfig, OnNewInitialThumbnails);
    }

    private void OnNewInitialThumbnails(BitmapSource bitmapSource, object? tag, double scale, Histogram? histogram,
        string message)
    {
        Execute.OnUIThread(() => { OriginalThumbnailImageSource = bitmapSource; });
    }

    /// <summary>
    /// Default settings at 12.5% output scale. The other methods here set their own scale on this
    /// configuration or on its clones before rendering.
    /// </summary>
    public ConvertConfig CreateConvertConfig()
    {
        ConvertConfig convertConfig = new ConvertConfig();
        convertConfig.SetOutputScale(0.125);
        return convertConfig;
    }

    /// <summary>
    /// Takes settings from the caller and keeps a clone. It marks the large thumbnail stale and
    /// asks for histogram and image through the adjustment pipeline.
    /// </summary>
    public void UpdateConvertConfig(ConvertConfig config)
    {
        _convertConfig = config.Clone();
        _isConvertConfigDirty = true;

        AdjustmentUpdated = UpdateImage.UpdateHistogramAndImage;
    }

    /// <summary>
    /// Resets the shown bitmaps, sets the thumbnail and displayed size from orientation, refits
    /// when the view is ready, fills the metadata text, opens the raw images and starts the first
    /// render. It runs on each Image set and each orientation change.
    /// </summary>
    private void InitializeImage()
    {
        if (Image is not null)
        {
            CropImageSource = null;
            LargeThumbnailImageSource = null;
            OriginalThumbnailImageSource = null;
            bool isFlipped = true;
            int imageRotate = 0;

            // Stored rotation in degrees, used to undo that rotation for the thumbnail.
            switch (Image.ImageData.MetaData.Orientation)
            {
                case ImageMetaData.RawRotationAngle.Zero:
                    imageRotate = 0;
                    break;
                case ImageMetaData.RawRotationAngle.CW90:
                    imageRotate = 90;
                    break;
                case ImageMetaData.RawRotationAngle.CW180:
                    imageRotate = 180;
                    break;
                case ImageMetaData.RawRotationAngle.CW270:
                    imageRotate = 270;
                    break;
            }

            // The thumbnail is rotated by the requested angle minus the stored one, and isFlipped
            // false swaps width and height. For example, stored CW90 with mode None rotates by −90
            // and keeps the metadata size; with Rotate90 it rotates by 0 and swaps. In Auto the
            // thumbnail is used as stored, and the size is swapped for 90 and 270.
            OrientationMode orientationMode = _adjustmentsEventGroup?.Orientation.Data ?? OrientationMode.Auto;
            switch (orientationMode)
            {
                //Zero = 0, CW90, CW180,CW270
                case OrientationMode.Auto:
                    ImageThumbnail = GetRotatedPreview(0, Image.Thumbnail);
                    if (Image.ImageData.MetaData.Orientation == ImageMetaData.RawRotationAngle.Zero ||
                        Image.ImageData.MetaData.Orientation == ImageMetaData.RawRotationAngle.CW180)
                        isFlipped = true;
                    else
                        isFlipped = false;
                    break;
                case OrientationMode.None:
                    ImageThumbnail = GetRotatedPreview(-imageRotate, Image.Thumbnail);
                    isFlipped = true;
                    break;
                case OrientationMode.Rotate90:
                    ImageThumbnail = GetRotatedPreview(90 - imageRotate, Image.Thumbnail);
                    isFlipped = false;
                    break;
                case OrientationMode.Rotate270:
                    ImageThumbnail = GetRotatedPreview(270 - imageRotate, Image.Thumbnail);
                    isFlipped = false;
                    break;
                case OrientationMode.Rotate180:
                    ImageThumbnail = GetRotatedPreview(180 - imageRotate, Image.Thumbnail);
                    isFlipped = true;
                    break;
            }

            if (isFlipped)
            {
                ImageHeight = Image.ImageData.MetaData.Height;
                ImageWidth = Image.ImageData.MetaData.Width;
            }
            else
            {
                ImageHeight = Image.ImageData.MetaData.Width;
                ImageWidth = Image.ImageData.MetaData.Height;
            }

            // Before the view is ready only the size is stored; the attach or size handler fits it
            // later.
            if (_isUiReady)
            {
                SetZoomLevel();
                _imageFrame!.Width = ImageWidth * ZoomLevel;
                _imageFrame.Height = ImageHeight * ZoomLevel;
            }

            ImageFileName = Image.FileName;
            ImageQuality = Image.ImageData.Quality;
            InitializeMetaData();

            try
            {
                // Opens two raw image objects from the same file: one for crop and thumbnail
                // renders, and one with a histogram request at the current stage for
                // RequestHistogram. On failure the warning is logged and _image is set to null.
                _rawImage = new RawImage(Image.ImageData.AbsoluteRawPath);

                _rawImageHistogram = new RawImage(Image.ImageData.AbsoluteRawPath);
                _rawImageHistogram.RequestHistogram(_histogramStage, 512);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Unable to open file " + Image.FileName + ". Exception: " + e.Message);
                Set(ref _image, null!, nameof(InitializeImage));
            }

            // Renders only when the pane is visible and ready; otherwise the attach or size
            // handler starts the render.
            if (IsVisible && _isUiReady)
            {
                CropUpdated = UpdateImage.UpdateHistogramAndImage;
            }

            if (_optionShowOriginalThumbnail)
            {
                RequestOriginalThumbnail();
            }

            // Listeners hear of the new image after the sizes, metadata and raw images are set.
            OnImageInitialized?.Invoke();
        }
    }

    public event System.Action OnImageInitialized;

    /// <summary>
    /// Builds the two status strings: the center one from ISO, aperture, shutter time and optional
    /// custom text, and the right one from the capture time. Missing values show N/A.
    /// </summary>
    private void InitializeMetaData()
    {
        if (_image == null)
        {
            MetaDataCenter = "";
            MetaDataRight = "";
            return;
        }

        ImageMetaData metaData = _image.ImageData.MetaData;
        if (metaData == null)
        {
            MetaDataCenter = "";
            MetaDataRight = "";
            return;
        }

        string shutterSpeedText = "N/A";
        if (!double.IsNaN(metaData.ShutterSpeed))
        {
            // The value is used as a power of two, and the denominator is rounded up to a multiple
            // of ten: 7 gives 128 and shows 1/130, and 8 gives 256 and shows 1/260.
            int shutterSpeed = (int)(Math.Pow(2, metaData.ShutterSpeed));
            shutterSpeed = (shutterSpeed % 10 != 0) ? shutterSpeed + (10 - (shutterSpeed % 10)) : shutterSpeed;
            shutterSpeedText = $"1/{shutterSpeed:F0}";
        }

        StringBuilder stringBuilder = new StringBuilder();
        string separator = "  ";

        // An ISO of zero and a NaN aperture both show N/A; the aperture has one decimal, such as
        // f/2.8.
        stringBuilder.AppendFormat("ISO: {0}", metaData.Iso != 0 ? (object)metaData.Iso : "N/A");
        stringBuilder.AppendFormat(separator);
        stringBuilder.AppendFormat("Av: {0}", !double.IsNaN(metaData.Aperture) ? $"f/{metaData.Aperture:0.0}" : "N/A");
        stringBuilder.AppendFormat(separator);
        stringBuilder.AppendFormat("Tv: {0}", shutterSpeedText);
        if (!string.IsNullOrEmpty(metaData.CustomInformation))
        {
            stringBuilder.AppendFormat(separator);
            stringBuilder.AppendFormat("Custom: {0}", metaData.CustomInformation);
        }

        MetaDataCenter = stringBuilder.ToString();

        stringBuilder.Clear();
        // Expects "yyyy:MM:dd HH:mm:ss". The colons in the date part become slashes so the
        // invariant parser accepts it. An empty or missing value, with no time part, shows "N/A".
        var imageTime = (metaData.DateTimeOriginal ?? "").Split(" ");
        string dateTimeString = "N/A";
        if (imageTime.Length > 1)
        {
            dateTimeString = imageTime[0].Replace(":", "/") + " " + imageTime[1];
            // Parsed as UTC and kept in UTC, so the shown time is the stored one, reformatted as
            // day/month/year.
            dateTimeString = DateTime.Parse(dateTimeString, CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal).ToString("dd/MM/yyyy HH:mm:ss");
        }
        stringBuilder.AppendFormat("Time: {0}", dateTimeString);
        MetaDataRight = stringBuilder.ToString();
    }

    /// <summary>
    /// Returns the source itself for angle 0, and otherwise a WriteableBitmap copy of the rotated
    /// image. Without a thumbnail argument, the current ImageThumbnail is rotated.
    /// </summary>
    public BitmapSource GetRotatedPreview(int angle, BitmapSource thumbnail = null)
    {
        if (thumbnail == null)
            thumbnail = ImageThumbnail;

        if (angle == 0)
            return thumbnail;

        var myRotateTransform = new RotateTransform(angle);

        var myTransformedBitmapSource = new TransformedBitmap();
        myTransformedBitmapSource.BeginInit();
        myTransformedBitmapSource.Source = thumbnail;
        myTransformedBitmapSource.Transform = myRotateTransform;
        myTransformedBitmapSource.EndInit();

        return new WriteableBitmap(myTransformedBitmapSource);
    }

    private void SetQuality(int quality)
    {
        ImageQuality = quality;
    }

    /// <summary>
    /// Stores the quality on the image data through ImageQuality and tells preview listeners.
    /// </summary>
    public void UpdateQuality(int quality)
    {
        SetQuality(quality);
        OnUpdatePreview?.Invoke();
    }

    /// <summary>
    /// Rebuilds the view markers from the raw points each time. A point outside the viewer is
    /// collapsed but still clamped to the edge, and 5 is subtracted to center the 10 px marker. For
    /// example, raw (100, 50) with the crop at (0, 0), zoom 1, 180 px horizontal padding and no
    /// vertical padding lands at (280, 50) and is drawn from (275, 45).
    /// </summary>
    public void UpdateWbPoints()
    {
        WbItems.Clear();
        foreach (var item in WbItemsRaw)
        {
            var converted = GetViewCoordinatesOfRaw(new Point(item.X, item.Y));
            var x = converted.X;
            var y = converted.Y;
            var visible = Visibility.Visible;
            // if in padding
            if (x < 0 || y < 0 || x > _imageScrollViewer!.ActualWidth || y > _imageScrollViewer.ActualHeight)
                visible = Visibility.Collapsed;

            x = x < 0 ? 0 : x;
            x = x > _imageScrollViewer!.ActualWidth ? _imageScrollViewer.ActualWidth : x;
            y = y < 0 ? 0 : y;
            y = y > _imageScrollViewer.ActualHeight ? _imageScrollViewer.ActualHeight : y;

            WbItems.Add(new RectItem()
            {
                X = x - 5,
                Y = y - 5,
                Width = item.Width,
                Height = item.Height,
                IsVisible = visible
            });
        }

        UpdateLargeThumbnail();
    }

    public Point GetViewCoordinatesOfRaw(Point raw)
    {
        // Inverse of GetRawImageCoordinatesForWB. When the frame is smaller than the viewer the
        // image is centered, so half the spare space is added; the offset is zero once the frame
        // fills that axis.
        double scrollbarX = Math.Max(0, _imageScrollViewer.ActualWidth - _imageFrame.ActualWidth) / 2;
        double scrollbarY = Math.Max(0, _imageScrollViewer.ActualHeight - _imageFrame.ActualHeight) / 2;
        double x = (raw.X - _crop.X) * ZoomLevel + scrollbarX;
        double y = (raw.Y - _crop.Y) * ZoomLevel + scrollbarY;
        return new Point(x, y);
    }

    public Point GetRawImageCoordinatesForWB(Point mousePositionInImageView)
    {
        // For example, with a viewer 1000 px wide, a 640 px frame at zoom 1 and crop X 0, a click
        // at 280 gives (280 − 180) / 1 + 0 = 100. At zoom 2 with crop X 300 and no spare space, a
        // click at 50 gives 325.
        double scrollbarX = Math.Max(0, _imageScrollViewer.ActualWidth - _imageFrame.ActualWidth) / 2;
        double scrollbarY = Math.Max(0, _imageScrollViewer.ActualHeight - _imageFrame.ActualHeight) / 2;

        double adjustedX = mousePositionInImageView.X - scrollbarX;
        double adjustedY = mousePositionInImageView.Y - scrollbarY;

        double rawX = _crop.X + (adjustedX / ZoomLevel);
        double rawY = _crop.Y + (adjustedY / ZoomLevel);
        return new Point(rawX, rawY);
    }

    /// <summary>
    /// Marker data for white-balance points: WbItemsRaw holds raw image pixels and WbItems holds
    /// view coordinates.
    /// </summary>
    public class RectItem
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public Visibility IsVisible { get; set; }
    }

    /// <summary>
    /// Removes the point within 100 raw pixels of the last click position, which OnPopup stores
    /// before showing the menu. The rebuilt list is sorted by X with duplicates removed, and
    /// removing the only point clears the list. Listeners then receive the new list.
    /// </summary>
    public void OnRemove()
    {
        PointCollection points = new PointCollection();
        foreach (var coord in WbItemsRaw)
        {
            Point rawCoords = GetRawImageCoordinatesForWB(_mouseDownPosition);
            if (rawCoords.X < coord.X + 100 && rawCoords.X > coord.X - 100
                                            && rawCoords.Y < coord.Y + 100 && rawCoords.Y > coord.Y - 100)
            {
                points = RemoveWBPoint(coord);
            }
        }

        if (points.Count > 0 || WbItemsRaw.Count == 1)
        {
            WbItemsRaw.Clear();

            foreach (var point in points)
            {
                WbItemsRaw.Add(new RectItem()
                {
                    Height = 10,
                    Width = 10,
                    X = point.X,
                    Y = point.Y
                });
            }

            UpdateWbPoints();
            OnPickerRemove?.Invoke(WbItemsRaw);
        }
    }

    public void OnRemoveAll()
    {
        // Clears every point and passes the empty list to listeners.
        foreach (var point in WbItemsRaw)
        {
            RemoveWBPoint(point);
        }

        WbItemsRaw.Clear();
        UpdateWbPoints();
        OnPickerRemove?.Invoke(WbItemsRaw);
    }

    /// <summary>
    /// Loads points from outside, each shifted by −5 on both axes. Listeners are not called and
    /// markers are not redrawn here.
    /// </summary>
    public void InitializeWhiteBalance(List<Point> points)
    {
        WbItemsRaw.Clear();
        foreach (Point point in points)
        {
            WbItemsRaw.Add(new RectItem()
            {
                Height = 10,
                Width = 10,
                X = point.X - 5,
                Y = point.Y - 5,
            });
        }
    }

    /// <summary>
    /// Copies all raw points, removes the first one equal to the given item's position, then sorts
    /// by X and drops exact duplicates. WbItemsRaw itself is left unchanged.
    /// </summary>
    public PointCollection RemoveWBPoint(RectItem points)
    {
        List<Point> coords = new();
        foreach (var coord in WbItemsRaw)
        {
            coords.Add(new Point(coord.X, coord.Y));
        }

        coords.Remove(new Point(points.X, points.Y));

        coords = coords.OrderBy(p => p.X).Distinct().ToList();
        PointCollection pc = new PointCollection(coords);

        return pc;
    }

    /// <summary>
    /// Works like RemoveWBPoint but adds the new position in place of the old one; when no point
    /// equals the old position, the new one is only added.
    /// </summary>
    public PointCollection MoveWBPoint(Point newPoint, Point oldPoint)
    {
        List<Point> coords = new();
        foreach (var coord in WbItemsRaw)
        {
            coords.Add(new Point(coord.X, coord.Y));
        }

        coords.Remove(new Point(oldPoint.X, oldPoint.Y));
        coords.Add(new Point(newPoint.X, newPoint.Y));

        coords = coords.OrderBy(p => p.X).Distinct().ToList();
        PointCollection pc = new PointCollection(coords);

        return pc;
    }

    /// <summary>
    /// Opens the point menu at the mouse only when the hit element is an Ellipse; other hits open
    /// nothing. The brief capture serves to read the position that OnRemove later uses.
    /// </summary>
    public void OnPopup(object sender, RoutedEventArgs e)
    {
        if (e is not System.Windows.Input.MouseButtonEventArgs args)
            return;

        // Click doesn't capture the mouse, so capture to get the exact position
        UIElement element = sender as UIElement;
        element.CaptureMouse();
        _mouseDownPosition = args.GetPosition(element);
        element.ReleaseMouseCapture();
        
        FrameworkElement? visualHit = args.OriginalSource as FrameworkElement;
        if (visualHit == null)
            return;
        
        FrameworkElement? view = GetView() as FrameworkElement;
        if (view == null)
            return;

        ContextMenu? contextMenu = null;
        if (visualHit is Ellipse)
        {
            contextMenu = view.FindResource("PointPopupMenu") as ContextMenu;
        }

        if (contextMenu == null)
            return;

        contextMenu.PlacementTarget = sender as UIElement;
        contextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
        contextMenu.IsOpen = true;
    }

    /// <summary>
    /// Stores where the context menu opened in element, frame and viewer coordinates; the fixed
    /// zoom actions use the frame and viewer points as anchors.
    /// </summary>
    public void OnContextMenuOpening(object sender, ContextMenuEventArgs e)
    {
        if (sender is UIElement element)
        {
            _contextMenuPosition = Mouse.GetPosition(element);
            _contextMenuImagePoint = Mouse.GetPosition(_imageFrame);
            _contextMenuScrollPoint = Mouse.GetPosition(_imageScrollViewer);
        }
    }

    public void OnZoomToFit()
    {
        ResetZoom();
    }

    /// <summary>
    /// Zooms to 100% while keeping the pixel under the context-menu position in place, then resets
    /// the stored anchors to _noPoint. OnZoom200 and OnZoom400 do the same at their levels.
    /// </summary>
    public void OnZoom100()
    {
        if (_contextMenuImagePoint == _noPoint || _contextMenuScrollPoint == _noPoint)
            return;
        ScaleImage(1.0, _contextMenuImagePoint, _contextMenuScrollPoint);
        _contextMenuImagePoint = _noPoint;
        _contextMenuScrollPoint = _noPoint;
    }

    public void OnZoom200()
    {
        if (_contextMenuImagePoint == _noPoint || _contextMenuScrollPoint == _noPoint)
            return;
        ScaleImage(2.0, _contextMenuImagePoint, _contextMenuScrollPoint);
        _contextMenuImagePoint = _noPoint;
        _contextMenuScrollPoint = _noPoint;
    }

    public void OnZoom400()
    {
        if (_contextMenuImagePoint == _noPoint || _contextMenuScrollPoint == _noPoint)
            return;
        ScaleImage(4.0, _contextMenuImagePoint, _contextMenuScrollPoint);
        _contextMenuImagePoint = _noPoint;
        _contextMenuScrollPoint = _noPoint;
    }

    /// <summary>
    /// Opens File Explorer with the raw file selected, but only when the file exists; failures are
    /// logged.
    /// </summary>
    public void OnOpenInExplorer()
    {
        if (_image == null)
            return;

        try
        {
            string imagePath = _image.ImageData.AbsoluteRawPath;
            if (File.Exists(imagePath))
            {
                System.Diagnostics.Process.Start("explorer.exe", $"/select,\"{imagePath}\"");
            }
        }
        catch (Exception e)
        {
            Logger.LogWarning($"Could not show image {_image.FileName} in folder. {e.Message}");
        }
    }

    /// <summary>
    /// Setting an image runs the full setup at once. For a new image, ErrorMessage is set to null,
    /// which its setter turns into the bare error text.
    /// </summary>
    public ImageFile Image
    {
        get => _image;
        set
        {
            Set(ref _image, value);
            InitializeImage();
            if (value is not null)
                ErrorMessage = null;
            HasImage = _image != null;
        }
    }
    private ProjectManager _projectManager;
    private ImageFile _image;

    public bool HasImage
    {
        get => _hasImage;
        set => Set(ref _hasImage, value);
    }


    /// <summary>
    /// Also writes the value into the current image's data.
    /// </summary>
    public int ImageQuality
    {
        get { return _imageQuality; }
        set
        {
            Set(ref _imageQuality, value);
            if (_image is not null)
            {
                _image.ImageData.Quality = _imageQuality;
            }
        }
    }

    /// <summary>
    /// Ignored while no image is set; ImageIsSelected behaves the same way.
    /// </summary>
    public string ImageFileName
    {
        get => _imageFileName;
        set
        {
            if (_image != null)
            {
                Set(ref _imageFileName, value);
            }
        }
    }

    public string MetaDataCenter
    {
        get => _metaDataCenter;
        private set { Set(ref _metaDataCenter, value); }
    }

    public string MetaDataRight
    {
        get => _metaDataRight;
        private set { Set(ref _metaDataRight, value); }
    }

    public bool ImageIsSelected
    {
        get => _imageIsSelected;
        set
        {
            if (_image != null)
            {
                Set(ref _imageIsSelected, value);
            }
        }
    }

    public bool OptionShowThumbnail
    {
        get => _optionShowThumbnail;
        set { Set(ref _optionShowThumbnail, value); }
    }

    public bool OptionShowCrop
    {
        get => _optionShowCrop;
        set { Set(ref _optionShowCrop, value); }
    }

    public bool OptionShowLargeThumbnail
    {
        get => _optionShowLargeThumbnail;
        set { Set(ref _optionShowLargeThumbnail, value); }
    }

    /// <summary>
    /// Turning the option on requests a new original thumbnail only when the zoom changed since the
    /// last request or no thumbnail is shown. The Original label shows only while the option is on.
    /// </summary>
    public bool OptionShowOriginalThumbnail
    {
        get => _optionShowOriginalThumbnail;
        set
        {
            if (Set(ref _optionShowOriginalThumbnail, value) && _optionShowOriginalThumbnail)
            {
                if (_oldZoom != ZoomLevel || OriginalThumbnailImageSource == null)
                {
                    OriginalThumbnailImageSource = null;
                    RequestOriginalThumbnail();
                }
            }

            if (_optionShowOriginalThumbnail)
            {
                OriginalText = Strings.Lookup("Generic", "Original");
            }
            else
            {
                OriginalText = null;
            }
        }
    }

    public string OriginalText
    {
        get => _originalText;
        set
        {
            Set(ref _originalText, value);
        } 
    }

    public BitmapSource ImageThumbnail
    {
        get => _imageThumbnail;
        set { Set(ref _imageThumbnail, value); }
    }

    public BitmapSource CropImageSource
    {
        get => _cropImageSource;
        set { Set(ref _cropImageSource, value); }
    }

    public BitmapSource LargeThumbnailImageSource
    {
        get => _largeThumbnailImageSource;
        set { Set(ref _largeThumbnailImageSource, value); }
    }

    public BitmapSource OriginalThumbnailImageSource
    {
        get => _originalThumbnailImageSource;
        set { Set(ref _originalThumbnailImageSource, value); }
    }

    /// <summary>
    /// Changing the stage asks for a new histogram right away when an image is set.
    /// </summary>
    public HistogramStage HistogramStage
    {
        get => _histogramStage;
        set
        {
            if (Set(ref _histogramStage, value))
            {
                if (Image != null)
                    RequestHistogram();
            }
        }
    }

    /// <summary>
    /// Only a real change has effects: _isZoomed becomes true above the fit zoom, the crop pipeline
    /// gets a histogram-and-image request, the original thumbnail is rendered again when shown, and
    /// ZoomText shows whole percent, such as 142% for 1.4213.
    /// </summary>
    public double ZoomLevel
    {
        get => _zoomLevel;
        set
        {
            if (Set(ref _zoomLevel, value))
            {
                _isZoomed = _zoomLevel > _minZoomLevel;
                CropUpdated = UpdateImage.UpdateHistogramAndImage;
                if (OptionShowOriginalThumbnail)
                {
                    RequestOriginalThumbnail();
                }

                ZoomText = $"{ZoomLevel * 100.0:F0}%";
            }
        }
    }

    public string ZoomText
    {
        get => _zoomText;
        private set { Set(ref _zoomText, value); }
    }

    public event Action<ObservableCollection<RectItem>>? OnPickerPressed;

    public event Action<ObservableCollection<RectItem>>? OnPickerRemove;

    /// <summary>
    /// Reads false when no adjustments group was given.
    /// </summary>
    public bool WhiteBalancePicker
    {
        get => _adjustmentsEventGroup != null && _adjustmentsEventGroup.WhiteBalancePicker.Data;
        set { _adjustmentsEventGroup.WhiteBalancePicker.Data = value; }
    }

    public RawImage? RawImage => _rawImage;

    public Cursor MapCursor
    {
        get => _mapCursor;
        set { Set(ref _mapCursor, value); }
    }

    public string RemovePoint => Strings.Lookup("Menu.Name", "Remove Point");

    public string RemoveAllPoints => Strings.Lookup("Menu.Name", "Remove All Points");

    public bool NormalizeHistogram
    {
        get => _uiConfigurationEventGroup.NormalizeHistogram.Data;
        set { _uiConfigurationEventGroup.NormalizeHistogram.Data = value; }
    }

    public bool ShowPixelColor
    {
        get => _uiConfigurationEventGroup.ShowPixelColor.Data;
        set { _uiConfigurationEventGroup.ShowPixelColor.Data = value; }
    }

    /// <summary>
    /// True only when the option is on and the last readout found an Rgb24 pixel.
    /// </summary>
    public bool ShowPixelValue => _uiConfigurationEventGroup.ShowPixelColor.Data && IsPixelColorValid;

    public string PixelColorR { get; private set; } = "";
    public string PixelColorG { get; private set; } = "";
    public string PixelColorB { get; private set; } = "";
    public bool   IsPixelColorValid { get; private set; }

    private string _errorMessage = "";
    /// <summary>
    /// NaN coordinates that mark the context-menu anchors as unset.
    /// </summary>
    private readonly Point _noPoint = new Point(double.NaN, double.NaN);

    /// <summary>
    /// View coordinates for drawing, rebuilt from WbItemsRaw by UpdateWbPoints.
    /// </summary>
    public ObservableCollection<RectItem> WbItems { get; set; } = new();


    public ObservableCollection<RectItem> WbItemsRaw { get; set; } = new();

    /// <summary>
    /// An empty or null value leaves only ErrorText; any other text is appended after a colon and a
    /// blank line.
    /// </summary>
    public string ErrorMessage
    {
        get => _errorMessage;
        set
        {
            if (string.IsNullOrEmpty(value))
            {
                _errorMessage = ErrorText;
            }
            else
            {
                _errorMessage = ErrorText + ":\n\n" + value;
            }
            
            NotifyOfPropertyChange(() => ErrorMessage);
        }
    }

    /// <summary>
    /// Kind of render that a change asks for; only UpdateHistogramAndImage sets the
    /// pending-histogram flag.
    /// </summary>
    public enum UpdateImage
    {
        UpdateImageOnly = 1,
        UpdateHistogramAndImage = 2,
    }

    /// <summary>
    /// Each set raises PropertyChanged even when the value is unchanged, and that starts the crop
    /// pipeline. Setting UpdateImageOnly never clears a pending histogram.
    /// </summary>
    public UpdateImage CropUpdated
    {
        get => _cropUpdated;
        private set
        {
            _cropUpdated = value;
            if (_cropUpdated == UpdateImage.UpdateHistogramAndImage)
                _isHistogramRequestPending = true;
            NotifyOfPropertyChange(() => CropUpdated);
        }
    }

    /// <summary>
    /// Feeds the sampled adjustment pipeline in the same way.
    /// </summary>
    public UpdateImage AdjustmentUpdated
    {
        get => _adjustmentUpdated;
        private set
        {
            _adjustmentUpdated = value;
            if (_adjustmentUpdated == UpdateImage.UpdateHistogramAndImage)
                _isHistogramRequestPending = true;
            NotifyOfPropertyChange(() => AdjustmentUpdated);
        }
    }

    /// <summary>
    /// Only the change notice matters here; the value stays true after the first pinch.
    /// </summary>
    public bool TouchUpdated
    {
        get => _touchUpdated;
        private set
        {
            _touchUpdated = value;
            NotifyOfPropertyChange(() => TouchUpdated);
        }
    }

    public ConvertConfig ConvertConfig => _convertConfig;
    public Rectangle Crop => _crop;

    /// <summary>
    /// Client ids given with each subscription and passed back to HandleDataEvent.
    /// </summary>
    private enum EventId
    {
        kProcessRecipeChanged = 0,
        kWhiteBalancePicker = 1,
        kShowPixelColor = 2,
        kOrientationChanged = 3,
        kCudaChanged = 4,
        kNormalizeHistogramChanged = 5,
    }

    /// <summary>
    /// Set when the convert settings are replaced and cleared by UpdateLargeThumbnail when it sends
    /// a request.
    /// </summary>
    private bool _isConvertConfigDirty;
    private Point _contextMenuPosition;
    private int _imageQuality;

    private string _imageFileName = "";
    private string _metaDataCenter = "";
    private string _metaDataRight = "";
    private bool _hasImage;
    private bool _imageIsSelected;
    private double _zoomLevel = 1.0;
    /// <summary>
    /// Fit zoom; wheel and touch zoom never go below it.
    /// </summary>
    private double _minZoomLevel;
    /// <summary>
    /// Zoom of the last original-thumbnail request.
    /// </summary>
    private double _oldZoom = 0d;

    private BitmapSource _imageThumbnail;
    private bool _isZoomed = false;
    private bool _optionShowThumbnail = true;
    private bool _optionShowCrop = true;
    private bool _optionShowLargeThumbnail = true;
    private bool _optionShowOriginalThumbnail;
    private BitmapSource _largeThumbnailImageSource;
    private BitmapSource _cropImageSource;
    
    private UpdateImage _cropUpdated = UpdateImage.UpdateImageOnly;
    private UpdateImage _adjustmentUpdated = UpdateImage.UpdateImageOnly;
    private bool _touchUpdated = false;

    private BitmapSource _originalThumbnailImageSource;
    private RawImage? _rawImage;
    private RawImage? _rawImageHistogram;
    private string _zoomText = "";
    private string _originalText = string.Empty;
    /// <summary>
    /// Visible region in image pixels, recomputed by FindCrop. Rectangle is a struct, so the copy
    /// passed as a tag keeps that request's values.
    /// </summary>
    private Rectangle _crop = new Rectangle(0, 0, 300, 200);
    private ConvertConfig _convertConfig;

    /// <summary>
    /// Callbacks for outside listeners: OnUpdatePreview after scroll and quality changes, and the
    /// histogram callbacks after each histogram render.
    /// </summary>
    public System.Action OnUpdatePreview;
    public System.Action<Histogram?> OnUpdateHistogram;
    public System.Action<HistogramBundle?> OnUpdateHistogramBundle;
    private readonly ProcessManager _processManager;
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
    private readonly AdjustmentsEventGroup? _adjustmentsEventGroup;
    private Point _contextMenuImagePoint;
    private Point _contextMenuScrollPoint;
    /// <summary>
    /// Last offsets set by ScaleImage or SetCropTopLeft.
    /// </summary>
    private double _scrollX;
    private double _scrollY;
    private bool _isFirst = true;

    private bool _isTestRunning;
    /// <summary>
    /// Marks a press that dragged a white-balance point; OnMouseUp reads it and then clears it.
    /// </summary>
    private bool _move;
    private Point _mouseDownPoint;
    private bool _isMouseDown;
    private Point _lastClickPosition;
    /// <summary>
    /// Holds the previous press for double-click and double-tap detection; MinValue means no
    /// pending press.
    /// </summary>
    private DateTime _lastClickTime = DateTime.MinValue;
    private Cursor _mapCursor;
    private HistogramStage _histogramStage = HistogramStage.InputImage;
    private static DateTime _lastLogTime = DateTime.Now;
}

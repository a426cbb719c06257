/*
 * Drives a progress animation on the thumbnail canvas while images are processed, and also serves
 * as the progress bar behind the process control panel. For each image, a drone flies to the first
 * thumbnail slot, carries a shrinking copy of the thumbnail down to two rotating cog wheels in the
 * lower right corner, and drops it there. ProcessManager events drive the cycle. ProcessProject
 * starts and stops the visuals. ProcessingStarted measures the time between successive image
 * starts, averages it into a shared per-image estimate, and starts a cycle whose length comes from
 * that estimate. Each cycle is a chain of storyboards, each started from the previous one's
 * Completed handler: FlyDroneToStart, then FlyDroneAndImageToWheel, then DropImage, then
 * AnimationDone, with two flags preventing overlapping cycles. The canvas, wheels and drone are
 * created lazily on first use, because the view is only reachable through the thumbnail view
 * model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using System.Windows.Threading;

using Caliburn.Micro;

using P1WindowsFoundation.UiProgressBar;

using InSight.Definitions;
using InSight.Project;
using P1WindowsFoundation.UiMessageBox;
using P1Infrastructure.Logging;
using InSight.UiImagesPanel;
using InSight.ImageFiles;
using InSight.Process;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;

namespace InSight.UiMain.UiThumbnailView
{
   internal class DroneAnimation : PropertyChangedBase, ICancelableProgressBar
   {
      /// <summary>
      /// Created once in CreateDrone; while started, each 15 ms tick advances the drone to its next
      /// frame.
      /// </summary>
      DispatcherTimer _droneTimer;
      /// <summary>
      /// Debug markers placed by SetMarker; ClearMarkers takes them off the canvas when Stop runs.
      /// </summary>
      List<Shape> _markerList = new List<Shape>();

      /// <summary>
      /// Top centre of the first thumbnail slot, recomputed at the start of every cycle; both
      /// flight legs are derived from it.
      /// </summary>
      private Point _startPoint;
      /// <summary>
      /// Point near the bottom right corner above the wheels, recomputed every cycle from the
      /// current canvas size.
      /// </summary>
      private Point _dropPoint;
      /// <summary>
      /// The three phase durations are 30 %, 50 % and 20 % of one cycle's length; for a 7 s cycle
      /// that is 2.1 s, 3.5 s and 1.4 s.
      /// </summary>
      double _flyToStartTime;
      double _flyToDropTime;
      double _dropTime;
      /// <summary>
      /// True from RunOneAnimation until AnimationDone; while it is set, a canvas resize leaves the
      /// drone where it is.
      /// </summary>
      private bool _isAnimationRunning;
      /// <summary>
      /// Gate for a new cycle. It is reopened as soon as the carry leg ends, before the drop
      /// finishes, so the next cycle can start during a drop.
      /// </summary>
      bool _canAnimationStart = true;

      Canvas _canvas;
      readonly ThumbnailViewModel _thumbnailViewModel;
      readonly ImagesPanelViewModel _imagesPanelViewModel;
      ThumbnailView _view;
      Image _smallWheel;
      Image _bigWheel;
      Image _drone;
      /// <summary>
      /// Ten entries, climbing through six drawings and back down, so cycling the index with a
      /// modulo gives a back-and-forth flapping loop.
      /// </summary>
      List<DrawingImage> _droneFrames = new List<DrawingImage>();
      int _droneFrameIndex;
      /// <summary>
      /// Lengths in device-independent pixels; the drone is square at this size except while shrunk
      /// for the carry leg.
      /// </summary>
      readonly double _defaultDroneSize = 60;
      /// <summary>
      /// How far the drone's bottom edge hangs below its target point: the drone top is placed at
      /// target.Y - (60 - 10).
      /// </summary>
      double _dronePaddingTop = 10;
      double _dropPointToRightEdge = 70;
      double _dropPointToBottomEdge = 10;
      double _dropImageWidth = 40;
      double _dropImageHeight = 30;
      /// <summary>
      /// Everything here is begun by Start and stopped by Stop. DrawWheels adds the two cog
      /// storyboards first, and Stop's RemoveRange depends on that order.
      /// </summary>
      List<Storyboard> _storyboardList = new List<Storyboard>();
      /// <summary>
      /// Thumbnail copies that were put on the canvas for carrying; Stop removes them from the
      /// canvas.
      /// </summary>
      List<Image> _imageList = new List<Image>();
      private readonly ProcessManager _processManager;
      /// <summary>
      /// Per-image processing estimate in milliseconds, shared through the DataEvent;
      /// ProcessingStarted writes it and UpdateProgressText reads it.
      /// </summary>
      private DataEvent<long> _estimatedProcessingTimeMs;
      private readonly DataEvent<bool> _showProgressAnimation;
      private readonly ProcessControlViewModel _processControlViewModel;
      private Brush _cogBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(0xFF, 0x81, 0x81, 0x81));
      private Action _cancelAction;
      private int _noOfImagesToProcess;
      private int _noOfImagesProcessed;
      private bool _isCancelled;
      private readonly ImageFileManager _imageFileManager;
      private Random _random = new Random();
      /// <summary>
      /// Intervals between consecutive image starts within runs. This class only ever appends to
      /// the list, so the estimate averages every interval recorded since construction.
      /// </summary>
      private List<double> _processTimeMsList = new List<double>();
      /// <summary>
      /// MinValue marks "no previous start". ProcessProject resets it when a run begins, so that
      /// the gap between two runs is never recorded as an interval.
      /// </summary>
      private DateTime _processStartTime = DateTime.MinValue;
      /// <summary>
      /// Expected end time of each started image, consumed in order by FindEstimatedAnimationTime.
      /// </summary>
      private Queue<DateTime> _processEndTimeList = new Queue<DateTime>();

      public DroneAnimation(ThumbnailViewModel thumbnailViewModel, 
         ImagesPanelViewModel imagesPanelViewModel, 
         ImageFileManager imageFileManager, 
         ProcessManager processManager,
         ProcessControlViewModel processControlViewModel,
         DataEvent<bool> showProgressAnimation,
         DataEvent<long> estimatedProcessingTime)
      {
         _thumbnailViewModel = thumbnailViewModel;
         _imagesPanelViewModel = imagesPanelViewModel;

         _imageFileManager = imageFileManager;

         _processManager = processManager;
         // These subscriptions route processing progress into the animation; every handler returns
         // early unless ShowProgressAnimation is set.
         _processManager.ProcessStartedEvent += ProcessingStarted;
         _processManager.ProcessStartedEvent += ProcessingEnded;
         _processManager.ProcessProjectEvent += ProcessProject;

         _processControlViewModel = processControlViewModel;
         // The control's stop button leads to the same Cancel path as the progress bar interface.
         _processControlViewModel.StopEvent += Cancel;

         _showProgressAnimation = showProgressAnimation;

         _estimatedProcessingTimeMs = estimatedProcessingTime;
      }

      /// <summary>
      /// Shows a cancelling message and records the cancellation, which ProcessProject reads to
      /// pick the end popup. It then runs the cancel action that was supplied through CancelAction,
      /// if any.
      /// </summary>
      private void Cancel()
      {
         _processControlViewModel.Info = Strings.Lookup("Generic", "Cancelling") + "...";
         _isCancelled = true;

         if (_cancelAction != null)
         {
            _cancelAction.Invoke();
         }
      }

      void ICancelableProgressBar.Cancel()
      {
         Cancel();
      }

      /// <summary>
      /// Closing the progress bar is forwarded to the process control's own stop handling.
      /// </summary>
      void IProgressBar.Close() 
      {
         _processControlViewModel.OnStop();
      }

      int IProgressBar.GetMax()
      {
         return _noOfImagesToProcess;
      }

      int IProgressBar.GetProgress()
      {
         return _noOfImagesProcessed;
      }

      Task IProgressBar.IncrementProgress()
      {
         _noOfImagesProcessed++;
         UpdateProgressText();
         return Task.CompletedTask;
      }

      /// <summary>
      /// Receives the total number of images, makes the process control start, and shows the 0/max
      /// text right away.
      /// </summary>
      Task IProgressBar.SetMax(int max)
      {
         _noOfImagesToProcess = max;

         _processControlViewModel.Start();

         UpdateProgressText();

         return Task.CompletedTask;
      }

      Task IProgressBar.SetProgress(int step) 
      {
         _noOfImagesProcessed = step;
         UpdateProgressText();
         return Task.CompletedTask;
      }

      /// <summary>
      /// Sets the processed count directly, like SetProgress, and rebuilds the text from the
      /// counters.
      /// </summary>
      Task IProgressBar.SetTextAndProgress(string stepText, int step) 
      {
         _noOfImagesProcessed = step;
         UpdateProgressText();
         return Task.CompletedTask;
      }

      /// <summary>
      /// Relative update: the delta is added to the current count.
      /// </summary>
      Task IProgressBar.UpdateProgress(int deltaStep, string stepText) 
      {
         _noOfImagesProcessed += deltaStep;
         UpdateProgressText();
         return Task.CompletedTask;
      }

      /// <summary>
      /// Remaining time is the number of images still to process multiplied by the per-image
      /// estimate. Example: an estimate of 1500 ms with 10 of 40 done leaves 30 images, 45000 ms,
      /// and the text "10/40 Est. time: 00:00:45".
      /// </summary>
      void UpdateProgressText()
      {
         int imagesLeft = _noOfImagesToProcess - _noOfImagesProcessed;
         TimeSpan timeSpan = TimeSpan.FromMilliseconds((double)_estimatedProcessingTimeMs.Data * imagesLeft);
         string info = $"{_noOfImagesProcessed}/{_noOfImagesToProcess} Est. time: {timeSpan.Hours:D2}:{timeSpan.Minutes:D2}:{timeSpan.Seconds:D2}";
         _processControlViewModel.Info = info;
      }

      /// <summary>
      /// Lazy setup; once _view is cached, every later call returns true at once. _view and _canvas
      /// are assigned before DrawWheels and CreateDrone because both read view resources and add to
      /// the canvas. Both also re-enter this method, directly or through OnCanvasSizeChanged, and
      /// those calls stop at the cached-view check.
      /// </summary>
      bool IsInitialized()
      {
         if (_view != null)
         {
            return true;
         }

         _view = _thumbnailViewModel.GetView() as ThumbnailView;

         // Not a view, called from xaml designer!
         if (_view == null)
         {
            return false;
         }

         _canvas = _view.MainCanvas;
         // The handler is attached before layout, so the wheels and the idle drone follow later
         // resizes; the direct call below sets the initial positions.
         _canvas.SizeChanged += OnCanvasSizeChanged;

         DrawWheels();
         CreateDrone();

         OnCanvasSizeChanged(null, null);

         return true;
      }

      /// <summary>
      /// The wheels' common centre line lies 30 px below the canvas bottom edge. The small wheel
      /// ends, and the big wheel begins, at the drop point's X. Example: on an 800 x 400 canvas the
      /// X is 730, the small wheel (30) sits at left 700, top 415, and the big wheel (40) at left
      /// 730, top 410.
      /// </summary>
      void OnCanvasSizeChanged(object sender, SizeChangedEventArgs e)
      {
         Logger.LogDebug("CanvasSizeChanged");

         if (!IsInitialized())
         {
            return;
         }

         double centerOfWheels = _canvas.ActualHeight + 30;
         double xPosOfWheels = _canvas.ActualWidth - _dropPointToRightEdge;

         Canvas.SetLeft(_smallWheel, xPosOfWheels - _smallWheel.Width);
         Canvas.SetTop(_smallWheel, centerOfWheels - _smallWheel.Height / 2);

         Canvas.SetLeft(_bigWheel, xPosOfWheels);
         Canvas.SetTop(_bigWheel, centerOfWheels - _bigWheel.Height / 2);

         // During a flight the drone's position belongs to the storyboards and their Completed
         // handlers. It is parked at the bottom centre only when idle.
         if (!_isAnimationRunning)
         {
            Canvas.SetLeft(_drone, _canvas.ActualWidth / 2);
            Canvas.SetTop(_drone, _canvas.ActualHeight - _defaultDroneSize);
         }
      }

      /// <summary>
      /// Runs one seven-second cycle on demand once the view is available.
      /// </summary>
      public void Test(int i)
      {
         if (!IsInitialized())
         {
            return;
         }

         RunOneAnimation(7);
      }

      /// <summary>
      /// Shows the wheels and the drone, restarts every stored storyboard, clears the cancel flag,
      /// shows the process control and starts flapping the drone.
      /// </summary>
      public void Start()
      {
         if (!IsInitialized())
         {
            return;
         }

         _smallWheel.Visibility = Visibility.Visible;
         _bigWheel.Visibility = Visibility.Visible;
         _drone.Visibility = Visibility.Visible;

         foreach (Storyboard storyboard in _storyboardList)
         {
            storyboard.Begin();
         }

         _isCancelled = false;
         _processControlViewModel.IsVisible = true;
         _droneTimer.Start();
      }

      /// <summary>
      /// Hides everything and stops all storyboards. It then removes the thumbnail copies from the
      /// canvas, stops the frame timer and marks the animation as idle, so the next resize parks
      /// the drone again.
      /// </summary>
      public void Stop()
      {
         if (!IsInitialized())
         {
            return;
         }

         _smallWheel.Visibility = Visibility.Hidden;
         _bigWheel.Visibility = Visibility.Hidden;
         _drone.Visibility = Visibility.Hidden;

         foreach (Storyboard storyboard in _storyboardList)
         {
            storyboard.Stop();
         }

         // The first two entries are the cog storyboards; the rest are drops of this batch.
         _storyboardList.RemoveRange(2, _storyboardList.Count - 2);

         foreach (Image image in _imageList)
         {
            _canvas.Children.Remove(image);
         }

         _droneTimer.Stop();

         _processControlViewModel.IsVisible = false;
         _isAnimationRunning = false;

         ClearMarkers();
      }

      /// <summary>
      /// Builds the two cog images from the same drawing resource. Each rotates about its own
      /// centre, because the RotateTransform centre is half its size. The small wheel makes a
      /// clockwise turn every 8 s, the big one a counter-clockwise turn every 10 s, both without
      /// end.
      /// </summary>
      void DrawWheels()
      {
         double smallWheelSize = 30;
         double bigWheelSize = 40;
         double cogTime = 10;

         _smallWheel = new Image
         {
            Width = smallWheelSize,
            Height = smallWheelSize,
            Source = (DrawingImage)_view.Resources["CogWheelDrawingImage"],
            RenderTransform = new RotateTransform(0, smallWheelSize / 2, smallWheelSize / 2),
            ClipToBounds = true
         };

         DoubleAnimation cogSmallWheelDoubleAnimation = new()
         {
            From = 0,
            To = 360,
            Duration = TimeSpan.FromSeconds(cogTime * 0.8),
            RepeatBehavior = RepeatBehavior.Forever
         };

         Storyboard cogSmallWheelStoryboard = new();
         Storyboard.SetTarget(cogSmallWheelDoubleAnimation, _smallWheel);
         Storyboard.SetTargetProperty(cogSmallWheelDoubleAnimation, new PropertyPath("(UIElement.RenderTransform).(RotateTransform.Angle)"));
         cogSmallWheelStoryboard.Children.Add(cogSmallWheelDoubleAnimation);
         // Starting the storyboard here sets the wheels turning as soon as they are created; Start
         // and Stop later control them through _storyboardList.
         _smallWheel.BeginStoryboard(cogSmallWheelStoryboard);

         _canvas.Children.Add(_smallWheel);

         _bigWheel = new Image
         {
            Width = bigWheelSize,
            Height = bigWheelSize,
            Source = (DrawingImage)_view.Resources["CogWheelDrawingImage"],
            RenderTransform = new RotateTransform(0, bigWheelSize / 2, bigWheelSize / 2),
            ClipToBounds = true
         };

         DoubleAnimation cogBigWheelDoubleAnimation = new()
         {
            From = 0,
            To = -360,
            Duration = TimeSpan.FromSeconds(cogTime),
            RepeatBehavior = RepeatBehavior.Forever
         };

         Storyboard cogBigWheelStoryboard = new();
         Storyboard.SetTarget(cogBigWheelDoubleAnimation, _bigWheel);
         Storyboard.SetTargetProperty(cogBigWheelDoubleAnimation, new PropertyPath("(UIElement.RenderTransform).(RotateTransform.Angle)"));
         cogBigWheelStoryboard.Children.Add(cogBigWheelDoubleAnimation);
         _smallWheel.BeginStoryboard(cogBigWheelStoryboard);

         _canvas.Children.Add(_bigWheel);

         // Added in this order at indices 0 and 1, which Stop keeps when it trims the list back to
         // the cog storyboards.
         _storyboardList.Add(cogSmallWheelStoryboard);
         _storyboardList.Add(cogBigWheelStoryboard);
      }

      /// <summary>
      /// Runs its body only once, guarded by the null check on _drone. It loads the frame sequence,
      /// places the drone at the idle bottom-centre position and creates the frame timer without
      /// starting it.
      /// </summary>
      void CreateDrone()
      {
         if (!IsInitialized())
         {
            return;
         }

         if (_drone == null)
         {
            _droneFrameIndex = 0;

            _droneFrames.Add((DrawingImage)_view.Resources["Drone1DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone2DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone3DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone4DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone5DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone6DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone5DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone4DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone3DrawingImage"]);
            _droneFrames.Add((DrawingImage)_view.Resources["Drone2DrawingImage"]);

            _drone = new Image
            {
               Source = _droneFrames[_droneFrameIndex],
               Width = _defaultDroneSize,
               Height = _defaultDroneSize
            };

            Canvas.SetLeft(_drone, _canvas.ActualWidth / 2);
            Canvas.SetTop(_drone, _canvas.ActualHeight - _defaultDroneSize);
            _canvas.Children.Add(_drone);

            _droneTimer = new DispatcherTimer();
            _droneTimer.Tick += AnimateDroneTick;
            // Ten frames at 15 ms per tick give one full flap sequence every 150 ms.
            _droneTimer.Interval = TimeSpan.FromMilliseconds(15);
         }
      }

      /// <summary>
      /// Advances to the next frame and wraps back to the first after the last one.
      /// </summary>
      private void AnimateDroneTick(object sender, EventArgs e)
      {
         if (_drone == null)
         {
            return;
         }

         _droneFrameIndex = (_droneFrameIndex + 1) % _droneFrames.Count;
         _drone.Source = _droneFrames[_droneFrameIndex];
      }

      /// <summary>
      /// Assumes the thumbnails fill a row with equal spacing split on both sides of each. Example:
      /// on a 1000 px canvas with 180 px thumbnails, 5 fit, the 100 px left over gives 10 px per
      /// side, and the result is X = 10 + 90 = 100, Y = 15. On a canvas narrower than one thumbnail
      /// the row count is 0 and the double division yields an infinite X.
      /// </summary>
      Point GetTopCenterPositionOfFirstImage()
      {
         int numberOfImagesInOneRow = (int)(_canvas.ActualWidth / _imagesPanelViewModel.ThumbnailWidth);
         double spaceBetweenImages = (_canvas.ActualWidth - numberOfImagesInOneRow * _imagesPanelViewModel.ThumbnailWidth) / (numberOfImagesInOneRow * 2);
         return new Point
         {
            X = spaceBetweenImages + _imagesPanelViewModel.ThumbnailWidth / 2,
            Y = 15
         };
      }

      /// <summary>
      /// Starts one cycle of the given length, split into the three phases. While a cycle blocks
      /// the start, the first pending image is still moved to the processed list without animation,
      /// so the image lists keep pace with processing.
      /// </summary>
      void RunOneAnimation(double seconds)
      {
         if (_isAnimationRunning)
         {
            Logger.LogWarning("Animation started while it ia already running");
         }

         if (!_canAnimationStart)
         {
            Logger.LogWarning("Could not start animation, one is already running");

            if (_imageFileManager.Images.Count > 0)
            {
               ImageFile imageFile = _imageFileManager.ImageList[0].Data;
               _imageFileManager.MoveImageToProcessedImages(imageFile);
            }

            return;
         }

         _isAnimationRunning = true;
         _canAnimationStart = false;

         // Example: seconds = 7 gives 2.1 s to reach the thumbnail, 3.5 s to carry it and 1.4 s to
         // drop it.
         _flyToStartTime = seconds * 0.3;
         _flyToDropTime = seconds * 0.5;
         _dropTime = seconds * 0.2;

         _startPoint = GetTopCenterPositionOfFirstImage();
         _dropPoint = new Point(_canvas.ActualWidth - _dropPointToRightEdge, _canvas.ActualHeight - _dropPointToBottomEdge);

         FlyDroneToStart();
      }

      ///////////////////////////////////////
      /// Start position, drone fly down to start position
      /// And start wheels
      ///////////////////////////////////////

      void FlyDroneToStart()
      {
         // Places the drone so it is centred horizontally over the start point, with its bottom 10
         // px below that point. A start of (100, 15) puts the drone's top left at (70, -35).
         Point droneStartPoint = _startPoint;
         droneStartPoint.X -= _defaultDroneSize / 2;
         droneStartPoint.Y -= (_defaultDroneSize - _dronePaddingTop);

         // The flight is applied as a translation on top of the Canvas position, so the path must
         // run from the drone's current Canvas position to the target. GenerateLinePath makes it
         // start at the origin.
         Point droneRealCurrentPosition = new Point(Canvas.GetLeft(_drone), Canvas.GetTop(_drone));

         PathGeometry moveFromPath = GenerateLinePath(droneRealCurrentPosition, droneStartPoint);

         // A fresh MatrixTransform is required because the previous leg's Completed handler set
         // RenderTransform to null, and the animation targets this transform's Matrix.
         _drone.RenderTransform = new MatrixTransform();

         MatrixAnimationUsingPath animationOfMoving = new()
         {
            PathGeometry = moveFromPath,
            Duration = TimeSpan.FromSeconds(_flyToStartTime),
            DoesRotateWithTangent = false
         };

         // Scale animation, back to original size
         DoubleAnimation animationOfWidchingWide = new()
         {
            To = _defaultDroneSize,
            Duration = TimeSpan.FromSeconds(_flyToStartTime)
         };

         DoubleAnimation animationOfWidchingHigh = new()
         {
            To = _defaultDroneSize,
            Duration = TimeSpan.FromSeconds(_flyToStartTime)
         };

         // Undoes the margin offset left by the shrink in the previous carry leg, so the drone is
         // centred again at full size.
         ThicknessAnimation thicknessAnimationOfWitchingBackToFullSize = new()
         {
            From = _drone.Margin,
            To = new Thickness(0, 0, 0, 0),
            Duration = TimeSpan.FromSeconds(_flyToStartTime),
         };

         Storyboard animationStoryboard = new();
         Storyboard.SetTarget(animationOfMoving, _drone);
         Storyboard.SetTargetProperty(animationOfMoving, new PropertyPath("(UIElement.RenderTransform).(MatrixTransform.Matrix)"));
         Storyboard.SetTarget(animationOfWidchingWide, _drone);
         Storyboard.SetTargetProperty(animationOfWidchingWide, new PropertyPath(FrameworkElement.WidthProperty));
         Storyboard.SetTarget(animationOfWidchingHigh, _drone);
         Storyboard.SetTargetProperty(animationOfWidchingHigh, new PropertyPath(FrameworkElement.WidthProperty));
         Storyboard.SetTarget(thicknessAnimationOfWitchingBackToFullSize, _drone);
         Storyboard.SetTargetProperty(thicknessAnimationOfWitchingBackToFullSize, new PropertyPath(FrameworkElement.MarginProperty));
         animationStoryboard.Children.Add(animationOfMoving);
         animationStoryboard.Children.Add(animationOfWidchingWide);
         animationStoryboard.Children.Add(animationOfWidchingHigh);
         animationStoryboard.Children.Add(thicknessAnimationOfWitchingBackToFullSize);

         // Moves the finished translation into Canvas.Left and Canvas.Top and drops the transform;
         // otherwise the next leg would measure its path from a stale position. The carry leg is
         // only started from here, after arrival.
         animationStoryboard.Completed += (s, e) =>
         {
            _drone.RenderTransform = null;

            Canvas.SetLeft(_drone, droneStartPoint.X);
            Canvas.SetTop(_drone, droneStartPoint.Y);

            FlyDroneAndImageToWheel();
         };

         // The cable is invisible during the approach and turns white for the carry leg; the cogs
         // go back to grey.
         _imagesPanelViewModel.DroneCableBrush = System.Windows.Media.Brushes.Transparent;
         CogBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(0xFF, 0x81, 0x81, 0x81));

         animationStoryboard.Begin();
      }

      ///////////////////////////////////////
      /// Drone flies to wheels
      /// Start moving Image to top of wheels with drone
      ///////////////////////////////////////

      void FlyDroneAndImageToWheel()
      {
         // Drone from start to drop
         Point droneStartPoint = _startPoint;
         droneStartPoint.X -= _defaultDroneSize / 2;
         droneStartPoint.Y -= (_defaultDroneSize - _dronePaddingTop);

         // The drone's arrival point over the wheels uses the same centring and 10 px hang as the
         // start point.
         Point droneDropPoint = _dropPoint;
         droneDropPoint.X -= _defaultDroneSize / 2;
         droneDropPoint.Y -= (_defaultDroneSize - _dronePaddingTop);

         // Image from start to drop
         Point imageStartPoint = _startPoint;
         imageStartPoint.X -= _imagesPanelViewModel.ThumbnailWidth / 2;

         Point imageDropPoint = _dropPoint;
         imageDropPoint.X -= _imagesPanelViewModel.ThumbnailWidth / 2;

         // Drone moves down
         PathGeometry moveDronePath = GenerateLinePath(droneStartPoint, droneDropPoint);
         _drone.RenderTransform = new MatrixTransform();

         MatrixAnimationUsingPath moveDroneAnimation = new()
         {
            PathGeometry = moveDronePath,
            Duration = TimeSpan.FromSeconds(_flyToDropTime),
            DoesRotateWithTangent = false
         };

         // Scale to half size
         DoubleAnimation animationOfShrinkingWide = new()
         {
            To = _defaultDroneSize / 2,
            Duration = TimeSpan.FromSeconds(_flyToDropTime)
         };

         DoubleAnimation animationOfShrinkingHigh = new()
         {
            To = _defaultDroneSize / 2,
            Duration = TimeSpan.FromSeconds(_flyToDropTime)
         };

         // Keeps the shrinking drone centred: halving 60 px to 30 px shifts it by 15 px left and
         // top.
         ThicknessAnimation thicknessAnimationOfShrinking = new()
         {
            From = new Thickness(0, 0, 0, 0),
            To = new Thickness((_defaultDroneSize - _defaultDroneSize / 2) / 2, (_defaultDroneSize - _defaultDroneSize / 2) / 2, 0, 0),
            Duration = TimeSpan.FromSeconds(_flyToDropTime)
         };

         Storyboard droneMoveStoryboard = new();

         Storyboard.SetTarget(moveDroneAnimation, _drone);
         Storyboard.SetTargetProperty(moveDroneAnimation, new PropertyPath("(UIElement.RenderTransform).(MatrixTransform.Matrix)"));
         Storyboard.SetTarget(animationOfShrinkingWide, _drone);
         Storyboard.SetTargetProperty(animationOfShrinkingWide, new PropertyPath(FrameworkElement.WidthProperty));
         Storyboard.SetTarget(animationOfShrinkingHigh, _drone);
         Storyboard.SetTargetProperty(animationOfShrinkingHigh, new PropertyPath(FrameworkElement.WidthProperty));
         Storyboard.SetTarget(thicknessAnimationOfShrinking, _drone);
         Storyboard.SetTargetProperty(thicknessAnimationOfShrinking, new PropertyPath(FrameworkElement.MarginProperty));
         droneMoveStoryboard.Children.Add(moveDroneAnimation);
         droneMoveStoryboard.Children.Add(animationOfShrinkingWide);
         droneMoveStoryboard.Children.Add(animationOfShrinkingHigh);
         droneMoveStoryboard.Children.Add(thicknessAnimationOfShrinking);

         // Commits the drone's final position, as in the approach leg; the other Completed handler
         // added below also runs when the storyboard finishes.
         droneMoveStoryboard.Completed += (s, e) =>
         {
            _drone.RenderTransform = null;

            Canvas.SetLeft(_drone, droneDropPoint.X);
            Canvas.SetTop(_drone, droneDropPoint.Y);
         };

         _imagesPanelViewModel.DroneCableBrush = System.Windows.Media.Brushes.White;

         ImageFile imageFile = null;
         // With no pending image the drone flies the leg empty, and arrival ends the cycle
         // directly through AnimationDone.
         if (_imageFileManager.Images.Count > 0)
         {
            imageFile = _imageFileManager.ImageList[0].Data;

            _imagesPanelViewModel.EnsureIsVisible(imageFile);

            // The image is moved to the processed list when pickup begins, not after the drop, so
            // the thumbnail panel updates immediately.
            _imageFileManager.MoveImageToProcessedImages(imageFile);

            // Move image with drone
            Image imageToMove = new() 
            { 
               Source = imageFile.Thumbnail, 
               Width = _imagesPanelViewModel.ThumbnailWidth,
               Height = _imagesPanelViewModel.ThumbnailWidth * 3 / 4,
               RenderTransform = new MatrixTransform()
            };

            _imageList.Add(imageToMove);

            Canvas.SetLeft(imageToMove, _startPoint.X - imageToMove.Width / 2);
            Canvas.SetTop(imageToMove, _startPoint.Y);
            _canvas.Children.Add(imageToMove);

            // Cloning the drone's path gives the copy the same translation as the drone over the
            // same duration, so the two move together.
            MatrixAnimationUsingPath animationOfImageMoving = moveDroneAnimation.Clone();

            DoubleAnimation animationOfImageShrinkingWide = new()
            {
               To = _dropImageWidth,
               Duration = TimeSpan.FromSeconds(_flyToDropTime)
            };

            DoubleAnimation animationOfImageShrinkingHigh = new()
            { 
               To = _dropImageHeight,
               Duration = TimeSpan.FromSeconds(_flyToDropTime)
            };

            // Shifts the copy right while it narrows so it stays centred: a 180 px copy shrinking
            // to 40 px moves 70 px.
            ThicknessAnimation thicknessAnimationOfImageShrinking = new()
            {
               From = new Thickness(0, 0, 0, 0),
               To = new Thickness((_imagesPanelViewModel.ThumbnailWidth - _dropImageWidth) / 2, 0, 0, 0),
               Duration = TimeSpan.FromSeconds(_flyToDropTime)
            };

            Storyboard.SetTarget(animationOfImageMoving, imageToMove);
            Storyboard.SetTargetProperty(animationOfImageMoving, new PropertyPath("(UIElement.RenderTransform).(MatrixTransform.Matrix)"));
            Storyboard.SetTarget(animationOfImageShrinkingWide, imageToMove);
            Storyboard.SetTargetProperty(animationOfImageShrinkingWide, new PropertyPath(FrameworkElement.WidthProperty));
            Storyboard.SetTarget(animationOfImageShrinkingHigh, imageToMove);
            Storyboard.SetTargetProperty(animationOfImageShrinkingHigh, new PropertyPath(FrameworkElement.HeightProperty));
            Storyboard.SetTarget(thicknessAnimationOfImageShrinking, imageToMove);
            Storyboard.SetTargetProperty(thicknessAnimationOfImageShrinking, new PropertyPath(FrameworkElement.MarginProperty));
            droneMoveStoryboard.Children.Add(animationOfImageMoving);
            droneMoveStoryboard.Children.Add(animationOfImageShrinkingWide);
            droneMoveStoryboard.Children.Add(animationOfImageShrinkingHigh);
            droneMoveStoryboard.Children.Add(thicknessAnimationOfImageShrinking);

            // Hands the copy to the drop phase and reopens the start gate right away.
            // _isAnimationRunning stays true until the drop finishes.
            droneMoveStoryboard.Completed += (s, e) =>
            {
               DropImage(imageToMove);
               _canAnimationStart = true;
            };
         }
         else
         {
            droneMoveStoryboard.Completed += (s, e) =>
            {
               AnimationDone();
            };
         }

         // Removing and re-adding the wheels puts them last among the canvas children, so they
         // draw on top of the copy added above and the dropped image seems to sink into them.
         _canvas.Children.Remove(_bigWheel);
         _canvas.Children.Remove(_smallWheel);
         _canvas.Children.Add(_bigWheel);
         _canvas.Children.Add(_smallWheel);

         droneMoveStoryboard.Begin();
      }


      ///////////////////////////////////////
      /// Drop image and start wheels normally
      ///////////////////////////////////////
      void DropImage(Image image)
      {
         // The cogs turn red for the duration of the drop; AnimationDone sets them back to grey.
         CogBrush = Brushes.Red;

         DoubleAnimation dropAnimationWithScale = new()
         {
            To = 0,
            Duration = TimeSpan.FromSeconds(_dropTime)
         };

         // Over the drop time the image collapses to zero width while its margin moves 20 px right
         // and 40 px down.
         Thickness from = image.Margin;
         Thickness to = image.Margin;
         to.Left += 20;
         to.Top += 40;
         ThicknessAnimation dropAnimationWithMargin = new()
         {
            From = from,
            To = to,
            Duration = TimeSpan.FromSeconds(_dropTime)
         };

         Storyboard dropStoryboard = new();
         Storyboard.SetTarget(dropAnimationWithScale, image);
         Storyboard.SetTargetProperty(dropAnimationWithScale, new PropertyPath(FrameworkElement.WidthProperty));
         Storyboard.SetTarget(dropAnimationWithMargin, image);
         Storyboard.SetTargetProperty(dropAnimationWithMargin, new PropertyPath(FrameworkElement.MarginProperty));
         dropStoryboard.Children.Add(dropAnimationWithScale);
         dropStoryboard.Children.Add(dropAnimationWithMargin);

         // Once the drop finishes, the storyboard leaves the list and the image leaves the canvas,
         // so neither builds up across cycles, and then the cycle ends.
         dropStoryboard.Completed += (s, e) =>
         {
            _storyboardList.Remove(dropStoryboard);
            _canvas.Children.Remove(image);

            AnimationDone();
         };

         // Added to the list so that a Stop during the drop also stops this storyboard.
         _storyboardList.Add(dropStoryboard);

         dropStoryboard.Begin();
      }

      /// <summary>
      /// Ends a cycle: grey cogs, and both flags reset so the drone may be parked and a new cycle
      /// may start.
      /// </summary>
      private void AnimationDone()
      {
         CogBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(0xFF, 0x81, 0x81, 0x81));
         _isAnimationRunning = false;
         _canAnimationStart = true;
      }

      /// <summary>
      /// Event arrives off the UI thread, so all work is marshalled. On start it clears the last
      /// start time and shows the animation. On end it stops everything, restores the image lists,
      /// and shows a cancelled or finished popup depending on the flag Cancel set.
      /// </summary>
      void ProcessProject(bool isRunning)
      {
         if (!ShowProgressAnimation)
         {
            return;
         }

         Execute.OnUIThread(() =>
         {
            if (isRunning)
            {
               _processStartTime = DateTime.MinValue;
               Start();
            }
            else
            {
               Stop();

               _imageFileManager.RestoreImages();

               if (_isCancelled)
               {
                  PopupMessage.Show(MessageNumber.NoMessageNumber, 
                     Strings.Lookup("Message.Title", "Processing"), 
                     Strings.Lookup("Message.Message", "Processing Cancelled"));
               }
               else
               {
                  PopupMessage.Show(MessageNumber.NoMessageNumber, 
                     Strings.Lookup("Message.Title", "Processing"), 
                     Strings.Lookup("Message.Message", "Processing Finished"));
               }
            }
         });
      }

      /// <summary>
      /// Each call records the time since the previous image start and updates the shared estimate
      /// with the average. Example: starts at 0 s, 2.0 s and 4.5 s give intervals of 2000 and 2500
      /// ms and an estimate of 2250 ms. The first start of a run records nothing and keeps the
      /// earlier estimate.
      /// </summary>
      void ProcessingStarted(ImageData imageData)
      {
         if (!ShowProgressAnimation)
         {
            return;
         }

         Execute.OnUIThread(() =>
         {
            Logger.LogDebug("Processing Started");

            // Calculate expected processing time
            if (_processStartTime != DateTime.MinValue)
            {
               TimeSpan ts = DateTime.Now - _processStartTime;
               double processTimeMs = ts.TotalMilliseconds;

               _processTimeMsList.Add(processTimeMs);
            }

            _processStartTime = DateTime.Now;

            if (_processTimeMsList.Count > 0)
            {
               ExpectedProcessTimeMs = (long)_processTimeMsList.Average();
            }

            Logger.LogDebug($"Estimated processing time: {ExpectedProcessTimeMs}");

            // Queues the expected end of this image, based on the current estimate.
            DateTime expectedEndTime = DateTime.Now + TimeSpan.FromMilliseconds(ExpectedProcessTimeMs);
            _processEndTimeList.Enqueue(expectedEndTime);

            // A cycle starts only when this end time is the only queued entry;
            // FindEstimatedAnimationTime then dequeues it and sizes the cycle from it.
            if (_processEndTimeList.Count == 1)
            {
               if (FindEstimatedAnimationTime(out int seconds, out _))
               {
                  RunOneAnimation(seconds);
               }
            }
         });
      }

      /// <summary>
      /// Only logs the end of an image; the animation timing depends solely on start events.
      /// </summary>
      void ProcessingEnded(ImageData imageData)
      {
         if (!ShowProgressAnimation)
         {
            return;
         }

         Execute.OnUIThread(() =>
         {
            Logger.LogDebug("Processing Ended");
         });
      }

      /// <summary>
      /// Dequeues the earliest expected end time. It keeps dequeuing while the remaining time is
      /// under a second and more entries exist, counting each one. The remaining time becomes whole
      /// seconds, at least 1. Example: one entry 2250 ms ahead gives 2 s; an entry 400 ms ahead
      /// gives 1 s. Returns false only when the queue is empty.
      /// </summary>
      bool FindEstimatedAnimationTime(out int seconds, out int missedImages)
      {
         seconds = 0;
         missedImages = 0;

         if (_processEndTimeList.Count > 0)
         {
            DateTime now = DateTime.Now;
            double ms = (_processEndTimeList.Dequeue() - now).TotalMilliseconds;

            int imagesProcessed = 1;

            while (ms < 1000 && _processEndTimeList.Count > 0)
            {
               ms = (_processEndTimeList.Dequeue() - now).TotalMilliseconds;
               imagesProcessed++;
            }

            seconds = Math.Max(1, (int)Math.Truncate(ms / 1000.0));

            if (imagesProcessed > 1)
            {
               missedImages = imagesProcessed - 1;
               Logger.LogWarning($"Unhandled case of animation not done in time. {missedImages - 1} images missed");
            }

            return true;
         }

         return false;
      }

      /// <summary>
      /// Places an element by its top-left corner on the canvas.
      /// </summary>
      void MoveTo(FrameworkElement element, Point point)
      {
         Canvas.SetLeft(element, point.X);
         Canvas.SetTop(element, point.Y);
      }

      /// <summary>
      /// Both points are shifted so the path starts at the origin, because it feeds a translation
      /// added to the element's Canvas position. Example: (70, -35) to (700, 340) becomes (0, 0) to
      /// (630, 375).
      /// </summary>
      PathGeometry GenerateLinePath(Point startPoint, Point endPoint)
      {
         endPoint.X -= startPoint.X;
         endPoint.Y -= startPoint.Y;
         startPoint.X = 0;
         startPoint.Y = 0;

         LineSegment seg1 = new()
         {
            Point = endPoint,
            IsStroked = true
         };

         PathFigure pFigure = new()
         {
            StartPoint = startPoint,
            Segments = new PathSegmentCollection
            {
               seg1
            }
         };

         PathGeometry pGeometry = new()
         {
            Figures = new PathFigureCollection
            {
               pFigure
            }
         };

         return pGeometry;
      }

      /// <summary>
      /// Cubic Bezier in absolute coordinates. Its control points are offset from each end by
      /// random values from -variation up to variation - 1, since Random.Next excludes its upper
      /// bound.
      /// </summary>
      PathGeometry GenerateRandomPath(Point startPoint, Point endPoint, int variation = 100)
      {
         Point ctrPnt1 = new(startPoint.X + _random.Next(-variation, variation), startPoint.Y + _random.Next(-variation, variation));
         Point ctrPnt2 = new(endPoint.X + _random.Next(-variation, variation), endPoint.Y + _random.Next(-variation, variation));

         PathFigure pFigure = new()
         {
            StartPoint = startPoint
         };

         BezierSegment seg = new(ctrPnt1, ctrPnt2, endPoint, true);
         pFigure.Segments.Add(seg);

         PathGeometry pGeometry = new();
         pGeometry.Figures.Add(pFigure);

         return pGeometry;
      }

      /// <summary>
      /// Set from PropertyChangedBase raises change notification and returns true only when the
      /// value changes; only then is the brush pushed on to the images panel.
      /// </summary>
      public Brush CogBrush
      {
         get
         {
            return _cogBrush;
         }
         set
         {
            if (Set(ref _cogBrush, value))
            {
               _imagesPanelViewModel.CogBrush = value;
            }
         }
      }

      /// <summary>
      /// Draws a 6 px red square centred on the point and records it so ClearMarkers can take it
      /// off the canvas.
      /// </summary>
      void SetMarker(Point point)
      {
         double markerSize = 6;

         Rectangle rect = new()
         {
            Height = markerSize,
            Width = markerSize,
            Fill = Brushes.Red
         };

         Canvas.SetLeft(rect, point.X - (markerSize / 2));
         Canvas.SetTop(rect, point.Y - (markerSize / 2));

         _markerList.Add(rect);

         _canvas.Children.Add(rect);
      }

      void ClearMarkers()
      {
         foreach (Shape shape in _markerList)
         {
            _canvas.Children.Remove(shape);
         }
      }

      /// <summary>
      /// Reads and writes the shared DataEvent directly, so the estimate is seen by everything
      /// holding the same DataEvent.
      /// </summary>
      long ExpectedProcessTimeMs
      {
         get
         {
            return _estimatedProcessingTimeMs.Data;
         }
         set
         {
            _estimatedProcessingTimeMs.Data = value;
         }
      }

      /// <summary>
      /// Checked first by each processing event handler; when false, the events do not affect the
      /// animation.
      /// </summary>
      bool ShowProgressAnimation
      {
         get
         {
            return _showProgressAnimation.Data;
         }
      }

      /// <summary>
      /// Write-only hook that Cancel invokes after marking the run cancelled.
      /// </summary>
      public Action CancelAction
      {
         set => _cancelAction = value;
      }
   }
}

/*
 * Lets the user pick a source folder of images, narrow them by capture time on a timeline, and
 * copy the chosen ones into the destination folder of the selected import recipe. Setting Path
 * creates a FileSearch for the source. When that search finishes, OnSearchComplete builds a
 * date-sorted list, sets up the timeline and, if asked, matches file names against a destination
 * search so that files already copied are left out. Slider changes feed CalculateNoOfImages, which
 * flags each image as included or not and refreshes the count text and the timeline ticks.
 * OnStartCopy hands the remaining paths to the FileCopyManager, and OnCopyComplete reports the
 * result and then either closes the view or rescans the destination; the source and destination
 * searches share one progress-bar field.
 */
using Caliburn.Micro;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.FileManagement;
using InSight.Import;
using InSight.Project;
using InSight.UiCustomControls;
using InSight.UiMain.UiProgressBar;
using InSight.UiStatusBar;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Tuple = System.Tuple;

namespace InSight.UiMain.UiCopyView
{
    internal class CopyViewModel : MainWindowContents, IDataEventHandler
    {
        private ProjectManager              _projectManager;
        private FileCopyManager             _fileCopyManager;
        /// <summary>
        /// Source folder chosen by the user; it is only assigned through SetPath, which also
        /// replaces the source searcher.
        /// </summary>
        private string                      _path;
        /// <summary>
        /// Last lower and upper age limits applied in each timeline mode, kept apart so
        /// CalculateNoOfImages can skip a recount when the sliders have not moved since the last
        /// pass in that mode.
        /// </summary>
        private ImageCalculation            _unzoomedImageCalculation = new ImageCalculation();
        private ImageCalculation            _zoomedImageCalculation = new ImageCalculation();
        private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
        private ImportRecipe                _currentImportRecipe;
        private FileSearch                  _fileSourceSearcher;
        private FileSearch                  _fileDestinationSearcher;
        /// <summary>
        /// Progress bar of the most recent source or destination search. StartSearch and
        /// StartDestinationSearch each overwrite it, and the completion handlers and OnInvisible
        /// close whatever it holds.
        /// </summary>
        private ICancelableProgressBar      _progressBar;
        /// <summary>
        /// Source images ordered by capture date, ascending, so index 0 is the oldest and the last
        /// entry is the newest; each entry carries the Included and FileFoundAtDestination flags
        /// used for counting and copying.
        /// </summary>
        private List<ImageInformation>      _sortedFileList;

        /// <summary>
        /// Manual "check if already copied" menu item, kept so
        /// AutomaticallySearchDestinationUpdated can hide it while automatic checking is on.
        /// </summary>
        private System.Windows.Controls.MenuItem _searchForDestinationFilesMenu;

        /// <summary>
        /// Width of the zoomed timeline in hours; a sequence shorter than this that falls on one
        /// day also disables zooming.
        /// </summary>
        private const int kZoomPeriod24Hours = 24;
        /// <summary>
        /// Slider positions as fractions of the timeline; CalculateNoOfImages treats 0 as the
        /// oldest end and 1 as the newest end.
        /// </summary>
        private double _lowerTimeProportion;
        private double _upperTimeProportion;
        private int _lowerTimeInt                       = 0;
        private double _timelineMs                      = 0;
        private DateTime _newestTime;
        private DateTime _oldestTime;
        /// <summary>
        /// Ends of the displayed timeline. The newest end always equals _newestTime, and the oldest
        /// end is either _oldestTime or 24 hours before the newest image when zoomed.
        /// </summary>
        private DateTime _newestTimeLineTime;
        private DateTime _oldestTimeLineTime;
        private bool _isTimeLineZoomed;
        private bool _showZoomCheckbox;
        private bool _showTimelineControl;
        /// <summary>
        /// Bound to the copy button; it is cleared whenever a source search starts.
        /// </summary>
        private bool _isCopyEnabled;

        /// <summary>
        /// One tick per image on the timeline: seconds from the left (oldest) edge, and whether
        /// that image would be copied.
        /// </summary>
        public ObservableCollection<Tuple<long, bool>> CaptureTimeSecList { get; } =  new ObservableCollection<Tuple<long, bool>>();

        private string _imagesFoundText                 = "No drive selected";

        /// <summary>
        /// Files found under the destination; null means no destination result is held, which makes
        /// the automatic check run a new search.
        /// </summary>
        private List<FileInformation> _destinationFileList = new List<FileInformation>();

        /// <summary>
        /// Set when the source path changes, and cleared only after a search returns at least one
        /// image.
        /// </summary>
        private bool _isSourceDirty;
        /// <summary>
        /// Starts true so the first automatic check after a source search runs a destination search
        /// rather than matching against the empty list.
        /// </summary>
        private bool _isDestinationDirty                = true;

        private int _upperTimeInt                       = 1000;

        /// <summary>
        /// Millisecond widths of the full timeline and the 24-hour timeline; both stay -1 until
        /// SetupTimeLine has run.
        /// </summary>
        private long _unzoomedTimeRangeMs               = -1;
        private long _zoomedTimeRangeMs                 = -1;

        private string _newestTimeText                  = "";
        private string _oldestTimeText                  = "";

        private string _newestTimeLineText              = "";
        private string _oldestTimeLineText              = "";

        /// <summary>
        /// Displayed timeline width in whole seconds; it is also the cutoff beyond which
        /// UpdateTimeLineImages drops ticks.
        /// </summary>
        private long _timeLineSpanSec                   = 1000;

        public event Action CloseEvent;

        public CopyViewModel(string title,
                             ProjectManager projectManager,
                             UiConfigurationEventGroup uiConfigurationEventGroup,
                             Action<string, List<KeyList>> addLocalKeys, 
                             Action<string> removeLocalKeys,
                             FileCopyManager fileCopyManager)
            : base(title, null, addLocalKeys, removeLocalKeys)
        {
            _uiConfigurationEventGroup   = uiConfigurationEventGroup;
            _fileCopyManager             = fileCopyManager;
            _projectManager              = projectManager;
            
            Menu = new P1WindowsFoundation.Window.Menu(title, this);
            Menu?.AddOptionMenu("Auto check for already copied files", "AutomaticallySearchDestination", Key.None, ModifierKeys.None);
            Menu?.AddOptionMenu("Add copied files to project", "AddCopiedFilesToProject", Key.None, ModifierKeys.None);
            // The action item is kept so its visibility can follow the automatic-check option.
            _searchForDestinationFilesMenu = Menu?.AddActionMenu("Check if files are already copied", new Action(StartDestinationSearch), Key.None, ModifierKeys.None);
            Menu?.AddMenuSeparator();
            // Setting Path runs SetPath, so this shortcut replaces the source searcher and starts
            // a search at once when the view is visible.
            Menu?.AddActionMenu("Test", new Action(() =>
                                                   {
                                                       Path = @"D:\Images\Test";
                                                   }), Key.L, ModifierKeys.None, "Search local folder");

            PutOnViewStack = false;

            TimeLineViewModel = new TimeLineViewModel();

            _sortedFileList = new List<ImageInformation>();

            // Events from the configuration groups are routed through a dispatcher built on the
            // constructing thread's WPF dispatcher. Each subscription is tagged with an EventId,
            // which HandleDataEvent switches on.
            var dataEventDispatcher = new DataEventDispatcher(this, System.Windows.Threading.Dispatcher.CurrentDispatcher);
            _uiConfigurationEventGroup.ImportRecipes.Subscribe(dataEventDispatcher, (int)EventId.kImportRecipe);
            _uiConfigurationEventGroup.SelectedImportRecipe.Subscribe(dataEventDispatcher, (int)EventId.kSelectedImportRecipe);
            _uiConfigurationEventGroup.AutoCheckForFilesAlreadyCopied.Subscribe(dataEventDispatcher, (int)EventId.kAutoCheckForFilesAlreadyCopied);
            _uiConfigurationEventGroup.AddCopiedFilesToProject.Subscribe(dataEventDispatcher, (int)EventId.kAddCopiedFilesToProject);

            // Must run before any binding reads DestinationPath, because that getter dereferences
            // _currentImportRecipe, which stays null until UpdateRecipe picks a recipe.
            UpdateRecipe();
        }

        // property and events
        public TimeLineViewModel TimeLineViewModel
        {
            get;
            set;
        }
        public string Path
        {
            get => _path;
            set
            {
                SetPath(value);
            }
        }

        public string DestinationPath
        {
            get => _currentImportRecipe.DestinationRootDirectory;
        }

        public string CopyButtonText => Strings.Lookup("Generic", "Copy Images");
        public string CancelButtonText => Strings.Lookup("Generic", "Cancel");

        public bool IsCopyEnabled
        {
            get => _isCopyEnabled;

            set => Set(ref _isCopyEnabled, value);
        }
        public string ImagesFoundText
        {
            get => _imagesFoundText;
            set => Set(ref _imagesFoundText, value);
        }
        /// <summary>
        /// Lower and upper slider values are kept in order: raising the lower value above the upper
        /// one drags the upper one along, and the reverse holds too. The nested set leaves both
        /// equal, so the other setter's check fails and the chain stops after one step; each setter
        /// then recounts the images.
        /// </summary>
        public int LowerTimeInt
        {
            get => _lowerTimeInt;
            set
            {
                Set(ref _lowerTimeInt, value);

                if (_lowerTimeInt > _upperTimeInt)
                {
                    UpperTimeInt = _lowerTimeInt;
                }

                CalculateNoOfImages();
            }
        }

        public int UpperTimeInt
        {
            get => _upperTimeInt;
            set
            {
                Set(ref _upperTimeInt, value);

                if (_lowerTimeInt > _upperTimeInt)
                {
                    LowerTimeInt = _upperTimeInt;
                }

                CalculateNoOfImages();
            }
        }

        /// <summary>
        /// Same ordering rule for proportions. For example, setting LowerTimeProportion to 0.7
        /// while the upper value is 0.5 first moves the upper value to 0.7, which recounts, and
        /// then this setter recounts again with both at 0.7.
        /// </summary>
        public double LowerTimeProportion
        {
            get => _lowerTimeProportion;
            set
            {
                Set(ref _lowerTimeProportion, value);

                if (_lowerTimeProportion > _upperTimeProportion)
                {
                    UpperTimeProportion = _lowerTimeProportion;
                }

                CalculateNoOfImages();
            }
        }

        public double UpperTimeProportion
        {
            get => _upperTimeProportion;

            set
            {
                Set(ref _upperTimeProportion, value);

                if (_upperTimeProportion < _lowerTimeProportion)
                {
                    LowerTimeProportion = _upperTimeProportion;
                }

                CalculateNoOfImages();
            }
        }

        public long TimeLineSpanSec
        {
            get => _timeLineSpanSec;
            set => Set(ref _timeLineSpanSec, value);
        }

        public string NewestTimeText
        {
            get => _newestTimeText;
            set => Set(ref _newestTimeText, value);
        }

        public string OldestTimeText
        {
            get => _oldestTimeText;
            set => Set(ref _oldestTimeText, value);
        }

        public string NewestTimeLineText
        {
            get => _newestTimeLineText;
            set => Set(ref _newestTimeLineText, value);
        }

        public string OldestTimeLineText
        {
            get => _oldestTimeLineText;
            set => Set(ref _oldestTimeLineText, value);
        } 

        /// <summary>
        /// Set returns true only when the value really changes, so the timeline is rebuilt on an
        /// actual toggle and not on a repeated assignment.
        /// </summary>
        public bool IsTimeLineZoomed
        {
            get => _isTimeLineZoomed;

            set
            {
                if(Set(ref _isTimeLineZoomed, value) == true)
                {
                    SetupTimeLine();
                }
            } 
        }

        public bool ShowZoomCheckbox
        {
            get => _showZoomCheckbox;
            set => Set(ref _showZoomCheckbox, value);
        }

        public bool ShowTimelineControl
        {
            get => _showTimelineControl;
            set => Set(ref _showTimelineControl, value);
        }

        /// <summary>
        /// These two options live in the shared configuration group, not in this view model. Their
        /// change notifications are raised in HandleDataEvent when the group reports a change.
        /// </summary>
        public bool AutomaticallySearchDestination
        {
            get => _uiConfigurationEventGroup.AutoCheckForFilesAlreadyCopied.Data;

            set => _uiConfigurationEventGroup.AutoCheckForFilesAlreadyCopied.Data = value;
        }

        public bool AddCopiedFilesToProject
        {
            get => _uiConfigurationEventGroup.AddCopiedFilesToProject.Data;

            set => _uiConfigurationEventGroup.AddCopiedFilesToProject.Data = value;
        }

        public string SourcePathLabel => Strings.Lookup("Generic", "Source") + ":";

        public string ImageInfoLabel => Strings.Lookup("Generic", "Number of Images to Copy") + ":"; 
        public string TimeLineLabel => Strings.Lookup("Generic", "Timeline (Drag sliders to select range)") + ":";
        public string TimeLineZoomScrollerLabel => Strings.Lookup("Generic", "Interact with the Timeline to select a range") + ":";
        public string DestinationPathLabel => Strings.Lookup("Generic", "Destination Folder") + ":";
        public string IsTimeLineZoomedLabel => Strings.Lookup("Generic", "Zoom to last 24 hours");
        public string TimelineIsUnavailableText => Strings.Lookup("Generic", "The Timeline is not available because one or more files do not have a timestamp recognised by the filesystem.") + "\n" + Strings.Lookup("Generic", "This typically happens if time has not been set on the camera.");
        public string OpenFolderText => Strings.Lookup("Generic", "Open Folder");

        public string TimeLineToolTip => Strings.Lookup("Generic", "Timeline shows when images have been captured");
        public string TimeLineZoomScrollerToolTip => Strings.Lookup("Generic", "Timeline shows when images have been captured") + "\n\n" + Strings.Lookup("Generic", "Drag left/right to scroll when zoomed. Click outside zoomed range to jump to position") + "\n" + Strings.Lookup("Generic", "Double click to zoom out full and again to return to previous zoomed range");

        /// <summary>
        /// A path set while the view is hidden only marks the source dirty, so the search is
        /// deferred to here. Because _isSourceDirty is cleared only when a search finds files, an
        /// empty folder is searched again each time the view is shown.
        /// </summary>
        protected override void OnVisible()
        {
            if (_isSourceDirty)
            {
                StartSearch();
            }
        }

        /// <summary>
        /// Hiding the view cancels and closes whichever search progress bar was opened last.
        /// </summary>
        protected override void OnInvisible()
        {
            _progressBar?.Cancel();
            _progressBar?.Close();
        }

        /// <summary>
        /// Both recipe events rebuild the destination searcher. The option events refresh their
        /// bound properties, and only the auto-check event also acts on the change.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kImportRecipe:
                case EventId.kSelectedImportRecipe:
                    UpdateRecipe();
                    break;

                case EventId.kAutoCheckForFilesAlreadyCopied:
                    AutomaticallySearchDestinationUpdated();
                    NotifyOfPropertyChange(nameof(AutomaticallySearchDestination));
                    break;

                case EventId.kAddCopiedFilesToProject:
                    NotifyOfPropertyChange(nameof(AddCopiedFilesToProject));
                    break;
            }
        }

        /// <summary>
        /// The dialog starts at the current destination. On OK the new folder is written into the
        /// current recipe object, and UpdateRecipe rebuilds the destination searcher for it.
        /// </summary>
        public void OnBrowse()
        {
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog())
            {
                dialog.SelectedPath = _currentImportRecipe.DestinationRootDirectory;
                var result = dialog.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    _currentImportRecipe.DestinationRootDirectory = dialog.SelectedPath;
                    NotifyOfPropertyChange(nameof(DestinationPath));
                    UpdateRecipe();
                }
            }
        }

        /// <summary>
        /// Only images that are inside the selected time range and whose names were not found at
        /// the destination are copied; if there are none, a message is shown and no job starts.
        /// Cancelling from the progress bar goes to CancelCopying, and completion goes to
        /// OnCopyComplete.
        /// </summary>
        public void OnStartCopy()
        {
            var sourceFileList = _sortedFileList.Where(obj => obj.Included && !obj.FileFoundAtDestination)
                                                .Select(obj => obj.Path)
                                                .ToList();
            if (sourceFileList.Count == 0)
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "File Copying", "No files to copy", null, true);
                return;
            }

            ICancelableProgressBar progressBar = ProgressBar.Create("File Copy", CancelCopying);
            // JobStarted needs no message, because progress and the result arrive later through
            // the bar and OnCopyComplete.
            var idCode = _fileCopyManager.StartCopy(progressBar, sourceFileList, OnCopyComplete);
            switch (idCode)
            {
                case FileCopyManager.ReturnCode.JobStarted:
                    break;

                case FileCopyManager.ReturnCode.JobAlreadyRunning:
                    PopupMessage.Show(MessageNumber.NoMessageNumber, "File Copying", "Unable to start copying.\nJob is already running", null, true);
                    break;

                case FileCopyManager.ReturnCode.DestinationDirectoryDoesNotExist:
                    PopupMessage.Show(MessageNumber.NoMessageNumber, "File Copying", "Unable to start copying.\nDestination directory does not exist", null, true);
                    break;
            }
        }

        /// <summary>
        /// Stops any running source or destination search before asking the owner to close the
        /// view.
        /// </summary>
        public void OnCancel()
        {
            _fileSourceSearcher?.StopSearch();
            _fileDestinationSearcher?.StopSearch();
            CloseEvent?.Invoke();
        }

        /// <summary>
        /// After stopping, the destination is searched again so that files copied before the cancel
        /// are flagged as already present.
        /// </summary>
        private void CancelCopying()
        {
            _fileCopyManager.StopCopy();
            StartDestinationSearch();
        }

         /// <summary>
         /// The heading reflects success, cancel or failure. Counts of failed and already-existing
         /// files are added only when they are non-zero, for example "Files copied: 12" followed by
         /// "Files failed: 3".
         /// </summary>
         private void OnCopyComplete(FileCopyResult result)
        {
            var builder = new StringBuilder();

            if (result.Success)
            {
                builder.AppendLine("File copy completed:");
            }
            else if (result.IsCancelled)
            {
                builder.AppendLine("File copy cancelled:");
            }
            else
            {
                builder.AppendLine("File copy failed:");
            }

            builder.AppendLine();
            builder.AppendLine($"  Files copied: {result.FilesCopiedList.Count}");
            if (result.FilesFailedList.Count > 0)
            {
                builder.AppendLine($"  Files failed: {result.FilesFailedList.Count}");
            }
            if (result.FilesAlreadyExistList.Count > 0)
            {
                builder.AppendLine($"  Files already copied: {result.FilesAlreadyExistList.Count}");
            }

            PopupMessage.Show(MessageNumber.NoMessageNumber, Strings.Lookup("Generic", "File Copy"), builder.ToString(), null, false);

            // On success the cached destination list is dropped, so a later automatic check
            // searches the destination afresh, and the view closes. Otherwise the destination is
            // rescanned to mark what did arrive.
            if(result.Success == true)
            {
                _destinationFileList = null;
                CloseEvent?.Invoke();
            }
            else
            {
                // The null-conditional compare treats a missing searcher as not running, so
                // StartDestinationSearch is still called and returns early on its own.
                if (_fileDestinationSearcher?.IsRunning != true)
                {
                    StartDestinationSearch();
                }
            }

            // Adding to the project runs on the thread pool, so the awaited TryAddImages does not
            // hold up this handler.
            if (AddCopiedFilesToProject && result.DestinationPathList.Count > 0)
            {
                Task.Run(async () => await AddIIQFiles(result.DestinationPathList));
            }
        }

        /// <summary>
        /// Only logs and returns when there is no current project. A false result from TryAddImages
        /// is logged as a warning and is not shown to the user.
        /// </summary>
        private async Task AddIIQFiles(List<String> fileList)
        {
            Logger.LogDebug($@"Adding {fileList.Count} IIQ files");
            ProjectData p1project = _projectManager.CurrentProject;
            if(p1project == null)
            {
                Logger.LogDebug("No current project");
                return;
            }

            if(await p1project.TryAddImages(fileList) == false)
            {
                Logger.LogWarning("Unable to add all images to project");
            }
        }

        /// <summary>
        /// Skipped while a source search runs, since both searches share _progressBar and the
        /// source completion path starts this search itself when the automatic check is on. Also
        /// skipped when UpdateRecipe left no destination searcher.
        /// </summary>
        private void StartDestinationSearch()
        {
            if (_fileSourceSearcher != null && _fileSourceSearcher.IsRunning)
            {
                return;
            }

            if (_fileDestinationSearcher == null)
            {
                return;
            }

            ImagesFoundText = "";

            // The cancel action reads the field when it is invoked, so it stops whichever
            // destination searcher exists at that moment, or does nothing if the field has been
            // cleared.
            _progressBar = ProgressBar.Create("Searching for images", () => _fileDestinationSearcher?.StopSearch());

            // A false return means the searcher is already busy, so the new progress bar is closed
            // and the user is told.
            if (!_fileDestinationSearcher.StartSearch(OnDestinationSearchComplete, _progressBar))
            {
                _progressBar?.Close();

                PopupMessage.Show(MessageNumber.NoMessageNumber, "Search for IIQ files", "Search is already in progress", null, true);
                return;
            }

            StatusBar.Status("Search Destination started", 10);
        }

        /// <summary>
        /// A null list means the search was cancelled, and all flags are left as they were.
        /// Otherwise the destination is marked clean. With files present, names are matched, the
        /// copy button is re-evaluated, and the count is redone with recalculate set, because the
        /// slider ages have not changed and the cache in CalculateNoOfImages would otherwise skip
        /// the recount.
        /// </summary>
        private void OnDestinationSearchComplete(List<FileInformation> files)
        {
            if(files == null)
            {
                StatusBar.Status("Search cancelled", 10);
                _progressBar?.Close();
                return;
            }

            StatusBar.Status($"Search completed. {files.Count} found,", 10);

            _isDestinationDirty = false;
            if (files.Count == 0)
            {
                _progressBar?.Close();
                CalculateNoOfImages(true);
                return;
            }

            _destinationFileList = files;

            _progressBar.SetTextAndProgress(Strings.Lookup("Generic", "Find already imported images"), 0);

            FindFilesAlreadyAtDestination();

            EnableCopyButton();

            _progressBar?.Close();

            CalculateNoOfImages(true);
        }

        /// <summary>
        /// The copy button stays disabled until the search completes. The cancel action stops the
        /// source searcher that SetPath created.
        /// </summary>
        private void StartSearch()
        {
            IsCopyEnabled = false;
            ImagesFoundText = "";
            _progressBar = ProgressBar.Create("Searching for images", () => _fileSourceSearcher.StopSearch());

            if (!_fileSourceSearcher.StartSearch(OnSearchComplete, _progressBar))
            {
                _progressBar?.Close();

                PopupMessage.Show(MessageNumber.NoMessageNumber, "Search for IIQ files", "Search is already in progress", null, true);
                return;
            }

            StatusBar.Status("Search started", 10);
        }

        /// <summary>
        /// Null means cancelled. An empty result returns before anything is rebuilt, so
        /// _isSourceDirty stays set and the previous list and timeline stay as they were.
        /// </summary>
        private void OnSearchComplete(List<FileInformation> files)
        {
            if (files == null)
            {
                StatusBar.Status("Search cancelled", 10);
                _progressBar?.Close();
                return;
            }

            StatusBar.Status($"Search completed. {files.Count} found,", 10);

            if (files.Count == 0)
            {
                _progressBar?.Close();
                return;
            }

            _isSourceDirty = false;

            // Ordering by Date makes the first entry the oldest capture and the last entry the
            // newest, which SetCaptureTimes and the timeline rely on.
            _sortedFileList = new List<ImageInformation>();
            foreach (var fileInformation in files.OrderBy(f => f.Date))
            {
                _sortedFileList.Add(new ImageInformation(fileInformation));
            }

            var firstImage  = _sortedFileList.ElementAt(0);
            var lastImage   = _sortedFileList.ElementAt(_sortedFileList.Count - 1);
            
            ImagesFoundText = $@"{files.Count} images found";

            //Don't show the timeline when the recorded capture time is earlier than 1980 as we'll treat this as a time not set in the image
            DateTime oldestTime = firstImage.Date;
            DateTime newestTime = lastImage.Date;
            var timeRange = newestTime - oldestTime;
            // Capture times must be stored before SetupTimeLine runs, because it derives the
            // ranges, the zoom checkbox and the timeline visibility from them.
            SetCaptureTimes(oldestTime, newestTime);
            SetupTimeLine();

            // With the automatic check on, a fresh destination search starts when no list is held
            // or the destination has changed; otherwise the held list is matched again against the
            // new source images. The source progress bar is closed before the destination search
            // opens its own.
            if (AutomaticallySearchDestination)
            {
                if (_destinationFileList == null || _isDestinationDirty)
                {
                    _progressBar?.Close();
                    StartDestinationSearch();
                }
                else
                {
                    FindFilesAlreadyAtDestination();
                    EnableCopyButton();

                     _progressBar?.Close();
                }
            }
            else
            {
                EnableCopyButton();

                _progressBar?.Close();
            }

            IsCopyEnabled = true;
        }
        /// <summary>
        /// Copy is enabled only when at least one included image is not yet at the destination and
        /// no copy job is running; a null list disables it.
        /// </summary>
        private void EnableCopyButton()
        {
            if (_sortedFileList != null)
            {
                if (_sortedFileList.Select(i => i.Included && !i.FileFoundAtDestination).Any(i => i)
                    && !_fileCopyManager.IsRunning)
                {
                    IsCopyEnabled = true;
                    return;
                }
            }

            IsCopyEnabled = false;
        }

        /// <summary>
        /// Matching uses the Name of each entry only, so a destination file with the same name
        /// counts as already copied whatever its folder or content. count tallies the images not
        /// found: 120 source images with 20 matching names give "100/120 images selected". When the
        /// timeline is hidden, the count shows every image instead.
        /// </summary>
        private void FindFilesAlreadyAtDestination()
        {
            int count = 0;

            if (_sortedFileList != null)
            {
                // Building the name list takes one pass, but each Contains is a linear scan, so
                // the work grows with the source count times the destination count.
                List<string> filenameList = new List<string>();
                foreach (var fileInformation in _destinationFileList)
                {
                    filenameList.Add(fileInformation.Name);
                }

                for (var i = 0; i < _sortedFileList.Count; ++i)
                {
                    var sortedFileInfo = _sortedFileList[i];
                    if (filenameList.Contains(sortedFileInfo.Name))
                    {
                        sortedFileInfo.FileFoundAtDestination = true;
                        _sortedFileList[i] = sortedFileInfo;
                    }
                    else
                    {
                        sortedFileInfo.FileFoundAtDestination = false;
                        _sortedFileList[i] = sortedFileInfo;
                        ++count;
                    }
                }

                if(_showTimelineControl == false)
                {
                    count = _sortedFileList.Count;
                }

                ImagesFoundText = $@"{count}/{_sortedFileList.Count} images selected";
                StatusBar.Status($@"{count}/{_sortedFileList.Count} need to be copied", 10);

                UpdateTimeLineImages();
            }

            _progressBar?.Close();
        }

        /// <summary>
        /// Turns the two slider proportions into age limits measured back from the newest timeline
        /// time, then flags each image. Example: an unzoomed range of 10 hours (36,000,000 ms) with
        /// lower 0.25 and upper 0.5 gives lowerAgeMs 27,000,000 and upperAgeMs 18,000,000. An image
        /// 6 hours older than the newest is then included, while images 8 or 4 hours older are not.
        /// Only included images not yet at the destination are counted.
        /// </summary>
        private void CalculateNoOfImages(bool recalculate = false)
        {
            // There is nothing to flag before a source search has produced images.
            if (!_sortedFileList.Any())
            {
                return;
            }

            var rangeMs = IsTimeLineZoomed ? _zoomedTimeRangeMs : _unzoomedTimeRangeMs;
            var lowerAgeMs = rangeMs * (1 - LowerTimeProportion);
            var upperAgeMs = rangeMs * (1 - UpperTimeProportion);

            // Each mode keeps its own last limits. Unless recalculate is set, an unchanged pair
            // means the flags are already current, and the pass is skipped.
            if (IsTimeLineZoomed)
            {
                if (!recalculate && lowerAgeMs == _zoomedImageCalculation.LowerAgeMs && upperAgeMs == _zoomedImageCalculation.UpperAgeMs)
                {
                    return;
                }

                _zoomedImageCalculation.LowerAgeMs = lowerAgeMs;
                _zoomedImageCalculation.UpperAgeMs = upperAgeMs;
            }
            else
            {
                if (!recalculate && lowerAgeMs == _unzoomedImageCalculation.LowerAgeMs && upperAgeMs == _unzoomedImageCalculation.UpperAgeMs)
                {
                    return;
                }

                _unzoomedImageCalculation.LowerAgeMs = lowerAgeMs;
                _unzoomedImageCalculation.UpperAgeMs = upperAgeMs;
            }

            int count = 0;

            for (var i = 0; i < _sortedFileList.Count; ++i)
            {
                var sortedFileInfo = _sortedFileList[i];
                var difference = _newestTimeLineTime - sortedFileInfo.Date;

                // An image older than the lower limit lies left of the lower slider; one younger
                // than the upper limit lies right of the upper slider.
                if (difference.TotalMilliseconds > lowerAgeMs)
                {
                    sortedFileInfo.Included = false;
                }
                else if (difference.TotalMilliseconds < upperAgeMs)
                {
                    sortedFileInfo.Included = false;
                }
                else
                {
                    if (!sortedFileInfo.FileFoundAtDestination)
                    {
                        count++;
                    }

                    sortedFileInfo.Included = true;
                }

                _sortedFileList[i] = sortedFileInfo;
            }

            // When the timeline is unavailable the sliders cannot narrow the selection, so the
            // displayed count shows every image.
            if (_showTimelineControl == false)
            {
                count = _sortedFileList.Count;
            }

            ImagesFoundText = $@"{count}/{_sortedFileList.Count} images selected";

            UpdateTimeLineImages();
        }

        /// <summary>
        /// setZoomSliderToMin is true when all captures are under 24 hours apart and share a day of
        /// the month. For dates less than a day apart, that means the same calendar day. Zooming
        /// then has no effect, so the checkbox is hidden and the full range is shown even if
        /// IsTimeLineZoomed is set.
        /// </summary>
        private void SetupTimeLine()
        {
            bool setZoomSliderToMin = false;
            //The zoom range can't be less than a day so if the zoom slider is unticked we stay zoomed to the end of the sequence
            var isLastImageFarFromMostRecent = _newestTime - _oldestTime;
            if (isLastImageFarFromMostRecent.TotalHours < kZoomPeriod24Hours
                && _newestTime.Day == _oldestTime.Day)
            {
                setZoomSliderToMin = true;
            }

            ShowZoomCheckbox = !setZoomSliderToMin;

            var totalCaptureTimeTimeSpan = _newestTime - _oldestTime;
            _unzoomedTimeRangeMs = (long)totalCaptureTimeTimeSpan.TotalMilliseconds;
            _zoomedTimeRangeMs = (long)TimeSpan.FromHours(kZoomPeriod24Hours).TotalMilliseconds;

            // The timeline needs a positive capture span and an oldest capture after 1980. A
            // single image, or identical capture times, gives a span of 0 and hides it.
            ShowTimelineControl = _unzoomedTimeRangeMs > 0 && _oldestTime.Year > 1980;

            if (!IsTimeLineZoomed || setZoomSliderToMin)
            {
                _oldestTimeLineTime = _oldestTime;
                _newestTimeLineTime = _newestTime;
                NotifyOfPropertyChange(OldestTimeLineText);
                NotifyOfPropertyChange(NewestTimeLineText);
            }
            else
            {
                // The zoomed view shows the 24 hours ending at the newest image; a newest capture
                // at 18:00 gives a window starting at 18:00 on the previous day.
                _oldestTimeLineTime = _newestTime - TimeSpan.FromHours(kZoomPeriod24Hours);
                _newestTimeLineTime = _newestTime;
                NotifyOfPropertyChange(OldestTimeLineText);
                NotifyOfPropertyChange(NewestTimeLineText);
            }

            OldestTimeLineText = FormatDateTime(_oldestTimeLineTime, true);
            NewestTimeLineText = FormatDateTime(_newestTimeLineTime, true);


            // TimeLineSpanSec becomes 86,400 when zoomed, and the recount at the end applies the
            // current slider proportions to the new range.
            var timeLineTimeSpan = _newestTimeLineTime - _oldestTimeLineTime;
            TimeLineSpanSec = (long)(timeLineTimeSpan.TotalMilliseconds / 1000);
            _timelineMs = timeLineTimeSpan.TotalMilliseconds;
            CalculateNoOfImages();
        }

        /// <summary>
        /// Ticks are placed relative to the newest image. An image 3,600 s older than the newest,
        /// on an 86,400 s span, sits at 82,800, and images older than the span (outside a zoomed
        /// window) are dropped. The long cast applies before the division by 1000, so seconds are
        /// truncated.
        /// </summary>
        private void UpdateTimeLineImages()
        {
            CaptureTimeSecList.Clear();
            if (_sortedFileList.Count == 0)
            {
                return;
            }

            //Timeline is drawn right to left with the oldest image on the left and the latest image on the right.
            //We store the time ticks in the list as time from the oldest time so this has to be reversed as we draw right to left
            long timeDiffSec = 0;
            foreach (var sortedFileInfo in _sortedFileList)
            {
                timeDiffSec = (long)(_newestTime - sortedFileInfo.Date).TotalMilliseconds / 1000;

                if (timeDiffSec > TimeLineSpanSec)
                {
                    continue;
                }

                CaptureTimeSecList.Add(new Tuple<long, bool>(TimeLineSpanSec - timeDiffSec, sortedFileInfo.Included && !sortedFileInfo.FileFoundAtDestination));
            }

            // The tick list is always rebuilt, but it is pushed to the timeline control only when
            // that control is shown.
            if(ShowTimelineControl)
            {
                TimeLineViewModel.UpdateEventData(CaptureTimeSecList, TimeLineSpanSec);
            }
        }

        private string FormatDate(DateTime date)
        {
            return date.ToShortDateString() + " " + date.ToShortTimeString();
        }

        /// <summary>
        /// Spans over 360 days return the fixed text "Years". Otherwise the result is days followed
        /// by hh.mm.ss, so 2 days 3 h 4 min 5 s gives "2 03.04.05".
        /// </summary>
        private string FormatTimeSpan(TimeSpan time)
        {
            if (time.Days > 360)
            {
                return $@"Years";

            }
            else if (time.Days > 1)
            {
                return $"{time.Days} {time.Hours:D2}.{time.Minutes:D2}.{time.Seconds:D2}";
            }

            return $"{time.Days} {time.Hours:D2}.{time.Minutes:D2}.{time.Seconds:D2}";
        }

        /// <summary>
        /// Returns the time alone when the chosen range is under 24 hours and the newest and oldest
        /// captures share a day of the month; otherwise it returns the date and the time on two
        /// lines. forTimeLine picks the displayed range instead of the full capture range, but the
        /// same-day test always uses the full capture times.
        /// </summary>
        private string FormatDateTime(DateTime date, bool forTimeLine)
        {
            var timeRange = forTimeLine ? _newestTimeLineTime - _oldestTimeLineTime : _newestTime - _oldestTime;
            if (timeRange.TotalHours < 24 && _newestTime.Day == _oldestTime.Day)
            {
                return $"{date.Hour:D2}:{date.Minute:D2}:{date.Second:D2}";
            }

            var builder = new StringBuilder();
            builder.AppendLine($"{date.Day}.{date.Month:D2}.{date.Year:D4}");
            builder.Append($"{date.Hour:D2}:{date.Minute:D2}:{date.Second:D2}"); //with tens digits so it doesn't shuffle About
            return builder.ToString();
        }

        /// <summary>
        /// Resets the slider fields directly, bypassing their setters, then disposes the previous
        /// source searcher and creates one for the new path. The search runs now only if the view
        /// is visible; otherwise OnVisible starts it because the source is marked dirty.
        /// </summary>
        private void SetPath(string path)
        {
            _lowerTimeInt = 0;
            _upperTimeInt = 1000;

            OldestTimeLineText = "";
            NewestTimeLineText = "";
            OldestTimeText = "";
            NewestTimeLineText = "";
            ImagesFoundText = "";

            // These will force a recalculation of the image count and update the UI (to say IIQ images to be copied) but we don't want them to run
            // if there are no images. So set this.NotifyOfPropertyChange ourselves here
            NotifyOfPropertyChange(nameof(LowerTimeInt));
            NotifyOfPropertyChange(nameof(UpperTimeInt));

            Set(ref _path, path, nameof(SetPath));

            if(_fileSourceSearcher != null)
            {
                _fileSourceSearcher.Dispose();
            }

            _isSourceDirty = true;
            
            _fileSourceSearcher = new FileSearch(path);
            NotifyOfPropertyChange(nameof(Path));
            if (IsVisible)
            {
                StartSearch();
            }
        }

        /// <summary>
        /// Picks the recipe whose Name equals the selected name and falls back to the first recipe,
        /// so the list must hold at least one recipe or the index throws. The destination searcher
        /// is rebuilt from scratch because the destination folder may have changed.
        /// </summary>
        private void UpdateRecipe()
        {
            string recipeName = _uiConfigurationEventGroup.SelectedImportRecipe.Data;
            IList<ImportRecipe> recipe = _uiConfigurationEventGroup.ImportRecipes.Data;
            var info = recipe.FirstOrDefault(r => r.Name == recipeName);
            if (info == null)
            {
                info = recipe[0];
            }

            _currentImportRecipe = info;
            NotifyOfPropertyChange(nameof(DestinationPath));

            if (_fileDestinationSearcher != null)
            {
                _fileDestinationSearcher.Dispose();
                _fileDestinationSearcher = null;
            }

            // A missing destination folder leaves no searcher, so a later destination search is
            // skipped.
            if (DestinationPath != null && Directory.Exists(DestinationPath))
            {
                _fileDestinationSearcher = new FileSearch(DestinationPath);

                // Dropping the held list and marking it dirty makes the next automatic check
                // search the new destination.
                _destinationFileList = null;
                _isDestinationDirty = true;
                if (AutomaticallySearchDestination && IsVisible)
                {
                    StartDestinationSearch();
                }
            }
        }

        /// <summary>
        /// Both fields are stored before formatting, because FormatDateTime reads them to choose
        /// between time-only text and date-and-time text.
        /// </summary>
        private void SetCaptureTimes(DateTime oldestTime, DateTime newestTime)
        {
            _oldestTime = oldestTime;
            _newestTime = newestTime;
           
            OldestTimeText = FormatDateTime(_oldestTime, false);
            NewestTimeText = FormatDateTime(_newestTime, false);
        }

        /// <summary>
        /// Ignored while the view is hidden. Turning the option on hides the manual menu item and
        /// searches the destination if no result is held yet; turning it off shows the item again.
        /// </summary>
        private void AutomaticallySearchDestinationUpdated()
        {
            if (!IsVisible)
            {
                return;
            }

            if (AutomaticallySearchDestination)
            {
                _searchForDestinationFilesMenu.Visibility = Visibility.Collapsed;
                if (_destinationFileList == null)
                {
                    StartDestinationSearch();
                }
            }
            else
            {
                _searchForDestinationFilesMenu.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Opens the folder in Windows Explorer or reports it as missing; a null or empty path also
        /// fails Directory.Exists and leads to the message.
        /// </summary>
        public void OnOpenSourceFolder()
        {
            var folder = _path;
            if (Directory.Exists(folder))
            {
                System.Diagnostics.Process.Start(new ProcessStartInfo("explorer.exe", $"{folder}"));
            }
            else
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Copy Files", "Folder does not exist" + "\n\n" + folder, null, true);
            }
        }

        public void OnOpenDestinationFolder()
        {
            var folder = DestinationPath;
            if (Directory.Exists(folder))
            {
                System.Diagnostics.Process.Start(new ProcessStartInfo("explorer.exe", $"{folder}"));
            }
            else
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Copy Files", "Folder does not exist" + "\n\n" + folder, null, true);
            }
        }

        /// <summary>
        /// Mutable holder for the last age limits applied in one timeline mode; both values start
        /// at 0.
        /// </summary>
        internal class ImageCalculation
        {
            public double   LowerAgeMs;
            public double   UpperAgeMs;
        }
    }
}

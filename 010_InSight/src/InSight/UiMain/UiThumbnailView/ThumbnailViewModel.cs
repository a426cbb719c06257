/*
 * Drives the thumbnail grid of loaded images. The constructor wires image-manager and
 * preview-generator events, builds a keyboard-bound menu whose entries depend on program options,
 * and subscribes to shared UI configuration values through a data event dispatcher. Dropped files
 * and folders are scanned for .iiq files, added to the current project in one batch, and can then
 * be handed to the process callback. While the view is visible, adding images is paused; the queue
 * is flushed when the view is hidden or the user presses U. Most settings live in the shared
 * configuration group, so properties here read and write it and raise change notifications when it
 * reports changes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Caliburn.Micro;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.ImageFiles;
using InSight.Preview;
using InSight.Process;
using InSight.Project;
using InSight.UiMain.UiHelpView;
using InSight.UiImagesPanel;
using InSight.UiMain.UiHelpView;
using InSight.UiMain.UiProgressBar;
using InSight.UiMain.UiThumbnailView;
using InSight.UiStatusBar;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;

namespace InSight.UiMain.UiThumbnailView
{
    class ThumbnailViewModel : MainWindowContents, IDataEventHandler, IViewAware
    {
        /// <summary>
        /// Client ids passed to the data event dispatcher; HandleDataEvent switches on them to tell
        /// which configuration value changed.
        /// </summary>
        private enum EventId
        {
            kAutoProcessOnDrop,
            kAnimationChanged,
            kShowShortCuts,
        }

        /// <summary>
        /// The base class receives the title, a null second argument and the local-key add and
        /// remove callbacks, which AddLocalViewKeys and the menu key bindings go through.
        /// </summary>
        public ThumbnailViewModel(string title, ProjectManager projectManager, 
            ProcessManager processManager,
            ProcessControlViewModel processControlViewModel, 
            PreviewGenerator previewGenerator, 
            ImageFileManager imageFileManager,
            Action<List<ImageData>> processImages,
            Action<string, List<KeyList>> addLocalKeys, Action<string> removeLocalKeys,
            Action<ImageFile, bool> selectImageForViewing,
            UiConfigurationEventGroup uiConfigurationEventGroup,
            Action setFocus,
            ProgramOptions programOptions,
            Action addImages,
            Action generateLogs) : 
            base(title, null, addLocalKeys, removeLocalKeys)
        {
            _projectManager = projectManager;
            _processManager = processManager;
            _previewGenerator = previewGenerator;
            _processImages = processImages;
            _uiConfigurationEventGroup = uiConfigurationEventGroup;
            _imageFileManager = imageFileManager;
            _addImagesAction = addImages;
            _generateLogsAction = generateLogs;

            _setFocus = setFocus;

            // The same option drives drag and drop and the drop-here placeholder, and
            // OnProjectImagesChangedEvent later recomputes ShowNoImages from the stored flag.
            _enableDragAndDrop = programOptions.EnableAddImages;
            ShowNoImages = programOptions.EnableAddImages;

            // CanDeselectImage lets the panel clear a selection; the selectImageForViewing
            // callback is passed straight through to the panel.
            ImagesPanelViewModel = new ImagesPanelViewModel(_previewGenerator, imageFileManager, selectImageForViewing, _uiConfigurationEventGroup)
            {
                CanDeselectImage = true
            };

            // OnImagesAdded handles auto scroll after new images arrive, and
            // PreviewGeneratorStatus shows or hides the preview menu entries.
            _imageFileManager.ImagesAddedEvent += OnImagesAdded;
            _previewGenerator.StatusEvent += PreviewGeneratorStatus;
            
            AddLocalViewKeys(Key.U, OnUpdate, "Update the images from in the queue");

            Menu = new Menu(title, this);
            // Widths are written to the shared ThumbnailWidth setting, so pressing 2 stores 320
            // there rather than resizing anything directly.
            Menu.AddActionMenu("Small Thumbnails", () => SetThumbnailWidth(160), Key.D1);
            Menu.AddActionMenu("Medium Thumbnails", () => SetThumbnailWidth(320), Key.D2);
            Menu.AddActionMenu("Large Thumbnails", () => SetThumbnailWidth(640), Key.D3);
            Menu.AddMenuSeparator();
            Menu.AddActionMenu("Go To Next", () => _imageFileManager.SelectNext(), Key.Right);
            Menu.AddActionMenu("Go To Previous", () => _imageFileManager.SelectPrevious(), Key.Left);
            // Up and Down pass the panel's current column count to the selection helpers, so the
            // step between rows follows the grid as it is currently laid out.
            Menu.AddActionMenu("Go To Above", () => _imageFileManager.SelectAbove(ImagesPanelViewModel.GetViewColumnCount()), Key.Up);
            Menu.AddActionMenu("Go To Below", () => _imageFileManager.SelectBelow(ImagesPanelViewModel.GetViewColumnCount()), Key.Down);
            Menu.AddMenuSeparator();
            Menu.AddActionMenu("View Last Selected Image", ImagesPanelViewModel.ViewImage, Key.Enter, ModifierKeys.None, "Open the last clicked image, indicated by a white border");
            Menu.AddActionMenu("Scroll to Last Selected Image", () => ImagesPanelViewModel.EnsureSelectedIsVisible(), Key.V, ModifierKeys.None, "Scroll to last clicked image, indicated by a white border");
         
            // Editing entries are added only outside the basic edition. Aerial mode gets add,
            // remove-all and undo/redo removal. Otherwise quality marking is offered, where G, B
            // and Space store 1, -1 and 0, and Ctrl+B removes bad images.
            if (programOptions.Edition != ProgramOptions.ProgramEdition.IXViewBasic)
            {
                if (programOptions.EnableAddImages)
                {
                    if (programOptions.EnableAerial)
                    {
                        Menu.AddMenuSeparator();
                        Menu.AddActionMenu("Add Images", _addImagesAction);
                        Menu.AddActionMenu("Remove All Images", ClearProjectAsk);
                        Menu.AddActionMenu("Remove Selected Images", () => _imageFileManager.RemoveSelectedImages(), Key.Delete);
                        Menu.AddActionMenu("Undo Remove Selected Images", () => _imageFileManager.UndoRemoveImages());
                        Menu.AddActionMenu("Redo Remove Selected Images", () => _imageFileManager.RedoRemoveImages());
                    }
                    else
                    {
                        Menu.AddMenuSeparator();
                        Menu.AddActionMenu("Mark Good", () => _imageFileManager.SetQuality(1), Key.G);
                        Menu.AddActionMenu("Mark Bad", () => _imageFileManager.SetQuality(-1), Key.B);
                        Menu.AddActionMenu("Mark Clear", () => _imageFileManager.SetQuality(0), Key.Space);
                        Menu.AddMenuSeparator();
                        Menu.AddActionMenu("Remove Bad Images", () => _imageFileManager.RemoveBadImages(), Key.B, ModifierKeys.Control);
                        Menu.AddActionMenu("Remove Selected Images", () => _imageFileManager.RemoveSelectedImages(), Key.Delete);
                        Menu.AddActionMenu("Undo Remove Selected Images", () => _imageFileManager.UndoRemoveImages());
                        Menu.AddActionMenu("Redo Remove Selected Images", () => _imageFileManager.RedoRemoveImages());
                    }
                }


                if (programOptions.EnableAerial)
                {

                    Menu.AddMenuSeparator();
                    Menu.AddActionMenu("Create Log Files...", _generateLogsAction);

                }
                // The Animations option menu refers by name to the OptionShowAnimations property
                // below.
                if (programOptions.IsTestMode)
                {
                    Menu.AddMenuSeparator();
                    Menu.AddOptionMenu("Animations", "OptionShowAnimations");
                }
            }

            // Kept in _animationMenus so UpdateAnimationMenus can show it only while the progress
            // animation setting is on.
            _animationMenus.Add(Menu.AddActionMenu("Restore Processed Images", () => _imageFileManager.RestoreImages()));
            // The preview entries start hidden; PreviewGeneratorStatus reveals them once the
            // generator reports a non-zero image count.
            _previewMenuSeparator = Menu.AddMenuSeparator();
            _startPreviewMenuItem = Menu.AddActionMenu("Start Preview Generator", () => _previewGenerator.Start());
            _stopPreviewMenuItem = Menu.AddActionMenu("Stop Preview Generator", () => _previewGenerator.Stop());

            _previewMenuSeparator.Visibility = System.Windows.Visibility.Hidden;
            _startPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;
            _stopPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;

            // NoImages holds the localized placeholder text; ShowNoImages separately decides
            // whether it is displayed.
            NoImages = Strings.Lookup("Generic", "Drop image files here...");

            _imageFileManager.ImagesChangedEvent += OnProjectImagesChangedEvent;

            // The dispatcher routes configuration changes to HandleDataEvent with the client id
            // given at each subscription.
            var eh = new DataEventDispatcher(this);


            _uiConfigurationEventGroup.ShowProgressAnimation.Subscribe(eh, (int)EventId.kAnimationChanged);
            _uiConfigurationEventGroup.ShowShortCuts.Subscribe(eh, (int)EventId.kShowShortCuts);
            // Applies the current animation setting at construction rather than waiting for a
            // change event.
            UpdateAnimationMenus();
        }

        /// <summary>
        /// A view of another type leaves _thumbnailView null, and ViewAttached is raised with null
        /// arguments in either case.
        /// </summary>
        public void AttachView(object view, object context = null)
        {
            _thumbnailView = view as ThumbnailView;
            ViewAttached?.Invoke(this, null);
        }
        public override object GetView(object context = null) => _thumbnailView;


        public event EventHandler<ViewAttachedEventArgs> ViewAttached;



        #region Event Handlers

        /// <summary>
        /// Pauses adding images while the thumbnails are on screen; OnUpdate or hiding the view
        /// flushes whatever was queued meanwhile.
        /// </summary>
        protected override void OnVisible()
        {
            base.OnVisible();
            _imageFileManager.PauseAddingImages();
        }

        /// <summary>
        /// Resumes adding, then starts flushing the queue without awaiting it, so images queued
        /// while visible are added without blocking this call.
        /// </summary>
        protected override void OnInvisible()
        {
            base.OnInvisible();
            _imageFileManager.ResumeAddingImages();
            _imageFileManager.FlushQueuedImagesAsync();

        }

        #endregion

        #region Management

        /// <summary>
        /// Marshalled to the UI thread because it changes WPF menu items. With zero images all
        /// three entries are hidden. Otherwise the separator shows and only the applicable action
        /// is visible; for example, running with 5 images shows Stop and hides Start.
        /// </summary>
        private void PreviewGeneratorStatus(bool isRunning, int noOfImages)
        {
            Execute.OnUIThread(() =>
            {
                if (noOfImages == 0)
                {
                    _previewMenuSeparator.Visibility = System.Windows.Visibility.Hidden;
                    _startPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;
                    _stopPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;
                }
                else
                {
                    _previewMenuSeparator.Visibility = System.Windows.Visibility.Visible;

                    if (isRunning)
                    {
                        _startPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;
                        _stopPreviewMenuItem.Visibility = System.Windows.Visibility.Visible;
                    }
                    else
                    {
                        _startPreviewMenuItem.Visibility = System.Windows.Visibility.Visible;
                        _stopPreviewMenuItem.Visibility = System.Windows.Visibility.Hidden; ;
                    }
                }

            });
        }


        /// <summary>
        /// Bound to U. With 12 queued images the status reads "Updating 12 images from the
        /// queue..." and the flush starts without being awaited; an empty queue only reports that
        /// nothing is queued.
        /// </summary>
        private void OnUpdate()
        {
            if (_imageFileManager.QueuedImageCount > 0)
            {
                StatusBar.Status($"Updating {_imageFileManager.QueuedImageCount} images from the queue...");
                _imageFileManager.FlushQueuedImagesAsync();
            }
            else
            {
              StatusBar.Status("No images in the queue to update.");

            }
        }

        public void SetThumbnailWidth(int width)
        {
            _uiConfigurationEventGroup.ThumbnailWidth.Data = width;
        }

        /// <summary>
        /// Shows or hides each animation-dependent menu item from the shared setting. When a drone
        /// animation exists, it also makes the process manager create progress bars. With the
        /// setting on, the manager reuses that animation with the cancel action attached; with it
        /// off, the standard progress bar factory is used.
        /// </summary>
        private void UpdateAnimationMenus()
        {
            var visible = _uiConfigurationEventGroup.ShowProgressAnimation.Data ? System.Windows.Visibility.Visible : System.Windows.Visibility.Hidden;
            foreach (var menu in _animationMenus)
                menu.Visibility = visible;
            if (_droneAnimation == null) 
                return;
            if (_uiConfigurationEventGroup.ShowProgressAnimation.Data) 
                _processManager.CreateProgressBarDelegate = (s, action) => { _droneAnimation.CancelAction = action; return _droneAnimation; };
            else _processManager.CreateProgressBarDelegate = InSight.UiMain.UiProgressBar.ProgressBar.Create;
        }


        /// <summary>
        /// Writes go to the shared setting, and the change notification for this property comes
        /// back through HandleDataEvent under kAnimationChanged.
        /// </summary>
        public bool OptionShowAnimations
        {
            get => _uiConfigurationEventGroup.ShowProgressAnimation.Data;
            set => _uiConfigurationEventGroup.ShowProgressAnimation.Data = value;
        }

        
        /// <summary>
        /// Only non-empty batches with AutoScroll on trigger scrolling, which runs on the UI thread
        /// 50 ms after the call, not during the add notification itself.
        /// </summary>
        private void OnImagesAdded(List<ImageData> images, bool forceAdd)
        {
            if (AutoScroll && images.Count > 0)
            {
                Execute.OnUIThreadAsync(async () =>
                {
                    await Task.Delay(50);
                    ImagesPanelViewModel.ScrollToBottom();
                });

            }
        }
        #endregion


        #region Data Event Handling

        /// <summary>
        /// Animation changes refresh menu visibility and the progress bar factory before notifying;
        /// shortcut changes only notify, and unknown ids are ignored.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch (clientId)
            {
                case (int)EventId.kAnimationChanged:
                    UpdateAnimationMenus();
                    NotifyOfPropertyChange(() => OptionShowAnimations);
                    break;
                case (int)EventId.kShowShortCuts:
                    NotifyOfPropertyChange(() => ShowShortCuts);
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region Drag And Drop

        /// <summary>
        /// Shows a copy cursor only for file-drop data; non-drag arguments or disabled drag and
        /// drop leave the effects untouched.
        /// </summary>
        public void OnDragOver(EventArgs args)
        {
            if (!_enableDragAndDrop)
                return;

            var e = args as System.Windows.DragEventArgs;
            if (e == null)
                return;

            e.Effects = e.Data.GetDataPresent(System.Windows.DataFormats.FileDrop)
                        ? System.Windows.DragDropEffects.Copy
                        : System.Windows.DragDropEffects.None;
        }

        /// <summary>
        /// Being async void, the caller does not wait. Focus is returned through _setFocus only
        /// after the files have been added. Data that is not a string array becomes null, which
        /// AddFilesOrFolder ignores.
        /// </summary>
        public async void OnDrop(EventArgs args)
        {
            if (!_enableDragAndDrop)
                return;

            var e = args as System.Windows.DragEventArgs;
            if (e == null)
                return;

            var files = e.Data.GetData(System.Windows.DataFormats.FileDrop) as string[];
            await AddFilesOrFolder(files);

            _setFocus?.Invoke();
        }

        /// <summary>
        /// Collects .iiq paths from dropped files, comparing the extension in lower case, and from
        /// folders, searched recursively, then adds them in one call. If auto-process on drop is
        /// set, only unprocessed images whose raw path is among the dropped ones are processed.
        /// Force-immediate mode is cleared in finally even on error, and failures are logged as
        /// warnings, not rethrown. For example, dropping a folder holding a.iiq and b.jpg plus a
        /// file c.IIQ collects a.iiq and c.IIQ.
        /// </summary>
        public async Task<Task> AddFilesOrFolder(string[] files)
        {
            if (files == null)
                return Task.CompletedTask;

            _imageFileManager.SetForceImmediate(true);
            try
            {
                var iiqFiles = new List<string>();
                foreach (var file in files)
                {
                    if (Directory.Exists(file))
                    {
                        // Recursively enumerate files, skipping any folders that throw access errors
                        if (_acceptIIQs)
                        {
                            foreach (var f in EnumerateIiqFilesSafe(file))
                                iiqFiles.Add(f);
                        }
                    }
                    else
                    {
                        var ext = Path.GetExtension(file)?.ToLower();
                        if (ext == ".iiq" && _acceptIIQs)
                            iiqFiles.Add(file);
                    }
                }

                // Batch all discovered IIQ files together instead of one list per dropped folder
                if (iiqFiles.Count > 0)
                    await AddIIQFiles(iiqFiles);

                if (_uiConfigurationEventGroup.AutoProcessOnDrop.Data)
                {
                    // Matching is exact string equality on AbsoluteRawPath, so images added by
                    // earlier drops, or stored under a differently written path, are not sent for
                    // processing.
                    var list = _imageFileManager.Images.Select(i => i.ImageData)
                        .Where(data => !data.IsProcessed && iiqFiles.Contains(data.AbsoluteRawPath))
                        .ToList();
                    if (list.Count > 0)
                        _processImages(list);
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning($"Unable to add one or more dropped files or folders: {e.Message}");
            }
            finally
            {
                _imageFileManager.SetForceImmediate(false);
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// Enumerates *.iiq files under <paramref name="rootFolder"/> recursively,
        /// using an explicit stack and per-directory error handling so one restricted
        /// subfolder (e.g. access denied) doesn't abort the whole scan.
        /// </summary>
        private static IEnumerable<string> EnumerateIiqFilesSafe(string rootFolder)
        {
            // Depth-first via the stack: each folder's own files are yielded before its subfolders
            // are visited, and results stream lazily as the caller iterates.
            var directoriesToScan = new Stack<string>();
            directoriesToScan.Push(rootFolder);

            while (directoriesToScan.Count > 0)
            {
                var currentDirectory = directoriesToScan.Pop();

                string[] files;
                try
                {
                    // Listing one level at a time means an exception skips only this folder, not
                    // the rest of the tree.
                    files = Directory.GetFiles(currentDirectory, "*.iiq", SearchOption.TopDirectoryOnly);
                }
                catch (UnauthorizedAccessException)
                {
                    continue; // skip restricted folder, keep going
                }
                catch (DirectoryNotFoundException)
                {
                    continue; // folder disappeared mid-scan
                }
                catch (IOException)
                {
                    continue; // skip transient folders (recycle bin race conditions, etc.)
                }

                foreach (var file in files)
                    yield return file;

                // If listing subfolders fails, the files already yielded stay in the result and
                // only the subtree below this folder is skipped.
                string[] subDirectories;
                try
                {
                    subDirectories = Directory.GetDirectories(currentDirectory);
                }
                catch (UnauthorizedAccessException)
                {
                    continue;
                }
                catch (DirectoryNotFoundException)
                {
                    continue;
                }
                catch (IOException)
                {
                    continue;
                }

                // Subfolders are popped in reverse order of listing, so the last one listed is
                // scanned next.
                foreach (var subDirectory in subDirectories)
                    directoriesToScan.Push(subDirectory);
            }
        }

        #endregion

        #region Clear Project

        /// <summary>
        /// ClearProject is passed as the callback of the OK/Cancel prompt, so the project is
        /// cleared only through that popup.
        /// </summary>
        public void ClearProjectAsk()
        {

            PopupMessage.ShowOKCancel(MessageNumber.NoMessageNumber, "Images", "Remove All Images\n\nThe image files themselves are not deleted.\nIt is only the program that forgets about the images.\nThey can always be added again later\n\n\nThis cannot be undone", ClearProject);
        }

        /// <summary>
        /// Clears whichever project is current at the moment the prompt's callback runs.
        /// </summary>
        public void ClearProject()
        {
            var project = _projectManager.CurrentProject;

            project.Clear();
        }

        #endregion

        #region Image Managemnt

        /// <summary>
        /// Adds the whole batch to the current project in one call, passing true as the second
        /// argument. With no project, the files are skipped after a debug log, and a false result
        /// is logged as a warning rather than thrown.
        /// </summary>
        private async Task AddIIQFiles(List<string> fileList)
        {
            Logger.LogDebug($@"Adding {fileList.Count} IIQ files");

            var project = _projectManager.CurrentProject;
            if (project == null)
            {
                Logger.LogDebug($@"No current project");
                return;
            }

            var task = await project.TryAddImages(fileList, true);
            if (!task)
                Logger.LogWarning("Unable to add all images to project");
        }



        /// <summary>
        /// The placeholder shows only when drag and drop is enabled and the manager reports no
        /// images.
        /// </summary>
        private void OnProjectImagesChangedEvent ()
        {
            ShowNoImages = _enableDragAndDrop &&  !_imageFileManager.HasImages;
        }


        /// <summary>
        /// Flushes queued images; being async void, callers cannot await completion or observe its
        /// exceptions.
        /// </summary>
        public async void RefreshImages()
        {
            await _imageFileManager.FlushQueuedImagesAsync();
        }

        #endregion

        #region Properties

        public ImagesPanelViewModel ImagesPanelViewModel { get; set; }

        public string NoImages
        {
            get => _noImagesText;
            set => Set(ref _noImagesText, value);
        }

        public bool ShowNoImages
        {
            get => _showNoImages;
            set => Set(ref _showNoImages, value);
        }

        public bool ShowProcessedImages
        {
            get => _showProcessedImaged;
            set => Set(ref _showProcessedImaged, value);
        }

        public string ProgressText
        {
            get => _progressText;
            set => Set(ref _progressText, value);
        }


        /// <summary>
        /// Looked up once when the instance is created.
        /// </summary>
        public string ShortCutTitle { get; set; } = Strings.Lookup("Generic", "Shortcuts:");

        /// <summary>
        /// Pass-through to the shared estimated processing time in milliseconds.
        /// </summary>
        long ExpectedProcessTimeMs
        {
            get => _uiConfigurationEventGroup.EstimatedProcessingTimeMs.Data;
            set => _uiConfigurationEventGroup.EstimatedProcessingTimeMs.Data = value;
        }


        private bool _enableDragAndDrop = true;
        private bool _showNoImages = true;
        private string _noImagesText = "";
        private readonly bool _acceptIIQs = true;
        
  
        /// <summary>
        /// Menu items whose visibility follows the progress animation setting.
        /// </summary>
        private readonly List<System.Windows.Controls.MenuItem> _animationMenus = new();

        private string _progressText = "";

        /// <summary>
        /// Change notification for this property arrives through the kShowShortCuts subscription,
        /// not from this setter.
        /// </summary>
        public bool ShowShortCuts
        {
            get => _uiConfigurationEventGroup.ShowShortCuts.Data;
            set => _uiConfigurationEventGroup.ShowShortCuts.Data = value;
        }

        /// <summary>
        /// The setter notifies directly, since no data event subscription here covers AutoScroll.
        /// </summary>
        public bool AutoScroll
        {
            get => _uiConfigurationEventGroup.AutoScroll.Data;
            set
            {
                _uiConfigurationEventGroup.AutoScroll.Data = value;
                NotifyOfPropertyChange(() => AutoScroll);
            }
        }

        public ShortCutViewModel ShortCutView { get; set; }
        #endregion

        readonly ProjectManager _projectManager;
        readonly ProcessManager _processManager;
        readonly Action<List<ImageData>> _processImages;
    
        Action _addImagesAction;
        Action _generateLogsAction;
      
        readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
        readonly PreviewGenerator _previewGenerator;
        /// <summary>
        /// Set in the constructor and toggled by PreviewGeneratorStatus as the generator reports
        /// its state.
        /// </summary>
        readonly System.Windows.Controls.Separator _previewMenuSeparator;
        readonly System.Windows.Controls.MenuItem _startPreviewMenuItem;
        readonly System.Windows.Controls.MenuItem _stopPreviewMenuItem;
        bool _showProcessedImaged ;
        readonly DroneAnimation _droneAnimation;
        private ThumbnailView _thumbnailView;
        readonly ImageFileManager _imageFileManager;
        /// <summary>
        /// Called after a drop to hand keyboard focus back; the null-conditional call tolerates a
        /// null callback.
        /// </summary>
        Action _setFocus;
    }

}

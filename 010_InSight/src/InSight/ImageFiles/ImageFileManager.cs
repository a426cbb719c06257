/*
 * Keeps a list of ImageFile wrappers in step with the current project's images, driven by the
 * ProjectManager events for add, remove, clear and full change that are subscribed in the
 * constructor. Added images go into a bounded AsyncVirtualizingCollection built over Images, or
 * wait in a pending queue while adding is paused until FlushQueuedImagesAsync runs. After each
 * change the list is sorted if configured, the preview thread is woken, and the manager's own
 * events are posted to the UI thread. Selection lives in SelectedImages plus CurrentSelectedImage
 * and _lastSelectedImage, and selection and quality changes are saved through the project's
 * SaveChangesToDb. User removal only hides images and records an undo operation, so undo and redo
 * just switch visibility back and forth.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using Caliburn.Micro;
using InSight.EventGroups;
using InSight.Project;
using InSight.Virtualization;
using InSight.VirtualizationPanel;
using InSight.Preview;
using InSight.UiImagesPanel;
using InSight.UiMain;
using InSight.Undo;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Logging;
using P1WindowsFoundation.Window;
using SortableObservableCollection = InSight.UiImagesPanel.SortableObservableCollection<InSight.ImageFiles.ImageFile>;

namespace InSight.ImageFiles
{
    /// <summary>
    /// This class listens to changes in the Project images, and maintains an up to date list of these images.
    /// This class is used by both the images panel and the map panel.
    /// </summary>
    internal class ImageFileManager : PropertyChangedBase,
                                      IDataEventHandler
    {
        #region Data Members
        /// <summary>
        /// Supplies CurrentProject for saving and visibility changes, and raises the project image
        /// events this class listens to.
        /// </summary>
        private readonly ProjectManager _projectManager;
        private readonly PreviewGenerator _previewGenerator;
        /// <summary>
        /// Holds the sort option and direction as strings that are parsed with Enum.TryParse, plus
        /// the IsImageSortDirty flag.
        /// </summary>
        private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
        //Used when something changes the Project, and we want to listen to those changes
        private DataEventDispatcher _dataEventDispatcher;
        //A thread that generates previews, when they are not available
        private Thread _previewThread;
        //Although this list will never have more than 3000 images displayed at one time, it will
        //be responsive for an unlimited number of images
        private AsyncVirtualizingCollection<ImageFile> _imageList;
        /// <summary>
        /// Master list that every index-based method (navigation, ImageAt, GeneratePreviews) works
        /// against; sorting reorders it in place.
        /// </summary>
        public SortableObservableCollection Images { get; set; } = new();

        /// <summary>
        /// Images taken out of Images by MoveImageToProcessedImages wait here until RestoreImages
        /// appends them back.
        /// </summary>
        public ObservableCollection<ImageFile> ProcessedImages { get; set; } = new();

        /// <summary>
        /// Holds no duplicates, because SelectImageAdd checks Contains before adding.
        /// </summary>
        public List<ImageFile> SelectedImages { get; set; } = new();

        /// <summary>
        /// Each Set releases one WaitOne in CheckForPreviewsMain; several Sets made while a pass is
        /// running collapse into a single extra pass.
        /// </summary>
        private AutoResetEvent _startPreviewThread = new AutoResetEvent(false);
        private readonly UndoManager _undoManager;
        private ImageFile _currentSelectedImage;
        /// <summary>
        /// Anchor for SelectNext and SelectPrevious; set by SelectOne and cleared when the project
        /// has no images.
        /// </summary>
        private ImageFile _lastSelectedImage;
        private string _sortContextProperty;

        /// <summary>
        /// If true, the images are sorted after they are added.
        /// </summary>
        public bool SortImagesWhenAdded { get; set; } = true;


        /// <summary>
        /// While true, newly added images are queued in _pendingImages instead of entering
        /// ImageList, unless the add is forced.
        /// </summary>
        private bool _isAddingPaused;
        private readonly System.Collections.Generic.List<ImageFile> _pendingImages = new();
        /// <summary>
        /// ORed with the forceAdd flag of each project add event, so when it is true, adds skip the
        /// pending queue even while paused.
        /// </summary>
        private bool _forceImmediate;

        /// <summary>
        /// Newly added images are inserted into the bounded ImageList and the
        /// corresponding Project.OnImagesAddedEvent is raised at the very end.
        /// </summary>
        public event Action<List<ImageData>, bool> ImagesAddedEvent;

        /// <summary>
        /// Images are removed from the bounded ImageList and the
        /// corresponding Project.OnImagesRemovedEvent is raised at the very end.
        /// </summary>
        public event Action<List<ImageData>> ImagesRemovedEvent;

        public event Action ImagesClearedEvent;

        public event Action ImagesChangedEvent;

        /// <summary>
        /// Sort settings are read before the project events are wired, and ImageList is created
        /// last over the already existing Images collection.
        /// </summary>
        public ImageFileManager(ProjectManager projectManager,
                                PreviewGenerator previewGenerator,
                                UndoManager undoManager,
                                UiConfigurationEventGroup uiConfigurationEventGroup,
                                bool sortImagesWhenAdded)
        {
            _projectManager = projectManager;
            _previewGenerator = previewGenerator;
            _undoManager = undoManager;

            _uiConfigurationEventGroup = uiConfigurationEventGroup;

            SortImagesWhenAdded = sortImagesWhenAdded;
            // Needs _uiConfigurationEventGroup, so it must stay after the assignment above.
            this.InitSortProperties();
            projectManager.ImagesChangedEvent += OnProjectImagesChangedEvent;
            projectManager.ImageContentChangedEvent += OnProjectImageContentChangedEvent;
            projectManager.ImagesAddedEvent += OnProjectImagesAddedEvent;
            projectManager.ImagesRemovedEvent += OnProjectImagesRemovedEvent;
            projectManager.ImagesClearEvent += OnProjectImagesClearEvent;

            // The dispatcher it creates is bound to the constructing thread, so the sort events
            // are handled on that thread.
            SubscribeToDataEvents();

            this.ImageProvider = new ImageFileProvider(Images, OnImagesLoaded);
            // ImageProvider reads from Images, so ImageList always reflects the same objects that
            // sorting and selection work on.
            this.ImageList = new AsyncVirtualizingCollection<ImageFile>(this.ImageProvider, 8, 3000);
        }

        /// <summary>
        /// Linear search by exact path string; returns the first match, or null when no image has
        /// that path.
        /// </summary>
        public ImageFile GetImageFile(string fullPath)
        {
            return Images.FirstOrDefault(img => img.ImageData.AbsoluteRawPath == fullPath);
        }

        void OnImagesLoaded(List<ImageFile> images)
        {
        }

        /// <summary>
        /// Reapplies the stored option and direction, e.g. after new images were appended unsorted.
        /// </summary>
        public void SortImages()
        {
            SortImagesBy(this.ImageSortBy, this._sortDirection);
        }

        //Sorts the image array by specific columns in the image metadata.
        private void SortImagesBy(ImageSortOption sortBy, ListSortDirection direction)
        {
            // Stored first so that a later SortImages call repeats this same ordering.
            ImageSortBy = sortBy;
            this._sortDirection = direction;

            // Each option picks one key for the in-place sort; an unmatched option leaves the
            // order unchanged but still refreshes ImageList below.
            switch (sortBy)
            {
                case ImageSortOption.CaptureNumber:
                    Images.Sort(img => img.ImageData.CaptureNumber, direction);
                    break;
                case ImageSortOption.GpsTimestamp:
                    Images.Sort(img => img.ImageData.MetaData.GpsTimeStampUTC, direction);
                    break;
                case ImageSortOption.ExifTime:
                    Images.Sort(img => img.ImageData.MetaData.DateTimeOriginal, direction);
                    break;
                case ImageSortOption.SerialNo:
                    Images.Sort(img => img.ImageData.MetaData.CameraSerialNo, direction);
                    break;
                case ImageSortOption.Quality:
                    Images.Sort(img => img.Quality, direction);
                    break;
                case ImageSortOption.CustomTag:
                    Images.Sort(img => img.ImageData.CustomTag, direction);
                    break;
                case ImageSortOption.Latitude:
                    Images.Sort(img => img.ImageData.MetaData.Latitude, direction);
                    break;
                case ImageSortOption.Longitude:
                    Images.Sort(img => img.ImageData.MetaData.Longitude, direction);
                    break;
                case ImageSortOption.Altitude:
                    Images.Sort(img => img.ImageData.MetaData.Altitude, direction);
                    break;
                case ImageSortOption.Pitch:
                    Images.Sort(img => img.ImageData.MetaData.Pitch, direction);
                    break;
                case ImageSortOption.Roll:
                    Images.Sort(img => img.ImageData.MetaData.Roll, direction);
                    break;
                case ImageSortOption.Yaw:
                    Images.Sort(img => img.ImageData.MetaData.Yaw, direction);
                    break;
                case ImageSortOption.RawPath:
                    Images.Sort(img => img.ImageData.AbsoluteRawPath, direction);
                    break;
                case ImageSortOption.Processed:
                    Images.Sort(img => img.ImageData.IsProcessed, direction);
                    break;
                default:
                    break;
            }

            // Only these two options reset IsImageSortDirty; the other sort keys leave the flag as
            // it is.
            if (ImageSortBy == ImageSortOption.ExifTime || ImageSortBy == ImageSortOption.SerialNo)
            {
                _uiConfigurationEventGroup.IsImageSortDirty.Data = false;
            }

            // Refreshes the virtualized ImageList so it shows the new order of Images.
            OnImagesChanged();
        }

        /// <summary>
        /// Maps a sort option to the string stored in SortContextProperty; any option not listed
        /// yields "?".
        /// </summary>
        private string GetPropertyName(ImageSortOption sortOption)
        {
            switch (sortOption)
            {
                case ImageSortOption.CaptureNumber:
                    return "ScpCaptureNumber";
                case ImageSortOption.GpsTimestamp:
                    return "ScpGpsTimestamp";
                case ImageSortOption.ExifTime:
                    return "ScpExifTime";
                case ImageSortOption.SerialNo:
                    return "ScpSerialNo";
                case ImageSortOption.Quality:
                    return "ScpQuality";
                case ImageSortOption.CustomTag:
                    return "ScpCustomTag";
                case ImageSortOption.Latitude:
                    return "ScpLatitude";
                case ImageSortOption.Longitude:
                    return "ScpLongitude";
                case ImageSortOption.Altitude:
                    return "ScpAltitude";
                case ImageSortOption.Pitch:
                    return "ScpPitch";
                case ImageSortOption.Roll:
                    return "ScpRoll";
                case ImageSortOption.Yaw:
                    return "ScpYaw";
                case ImageSortOption.RawPath:
                    return "ScpRawPath";
                case ImageSortOption.Processed:
                    return "ScpProcessed";
                default:
                    return "?";
            }
        }

        /// <summary>
        /// Filled by Enum.TryParse; when parsing fails, TryParse writes the default enum value,
        /// which for the direction is Ascending.
        /// </summary>
        public ImageSortOption ImageSortBy;
        public ListSortDirection _sortDirection;
        private int _queuedImageCount;

        void InitSortProperties()
        {
            // An unparsable setting leaves the default values rather than throwing.
            Enum.TryParse(_uiConfigurationEventGroup.SelectedImageSortOption.Value, out ImageSortBy);
            Enum.TryParse(_uiConfigurationEventGroup.SelectedImageSortDirection.Value, out this._sortDirection);

            // Goes through the property setter, which also calls Images.Reset.
            SortContextProperty = GetPropertyName(ImageSortBy);
        }

        public void RemoveBadImages()
        {
            // A Quality of -1 marks an image as bad; the images are hidden through the undoable
            // removal path rather than deleted.
            var images = Images.Where(img => img.Quality == -1).Select(img => img.ImageData).ToList();
            RemoveImages(images, "Remove Bad Images");
        }

        public void RemoveSelectedImages()
        {
            var images = SelectedImages.Select(img => img.ImageData).ToList();
            RemoveImages(images, "Remove Selected Images");
        }

        /// <summary>
        /// Ignores files that are not in Images, so no undo entry is recorded for them.
        /// </summary>
        public void OnRemoveImage(ImageFile imageFile)
        {
            if (Images.Contains(imageFile))
            {
                var image = new List<ImageData>();
                image.Add(imageFile.ImageData);
                RemoveImages(image, "Remove Selected Images");
            }
        }

        /// <summary>
        /// Unwraps a DataWrapper&lt;ImageFile&gt;; any other object, or null, yields null.
        /// </summary>
        private ImageFile GetImageFile(object dataWrapper)
        {
            var wrapper = dataWrapper as DataWrapper<ImageFile>;
            return wrapper == null ? null : wrapper.Data;
        }


        /// <summary>
        /// Does nothing on a null or empty list, so no empty undo operation is recorded.
        /// </summary>
        private void RemoveImages(List<ImageData> imageDatas, string undoableOperation)
        {
            if (imageDatas == null || imageDatas.Any() == false)
            {
                return;
            }

            // Hides the images first, so that EnsureSelectedImageExist sees the new IsHidden
            // values.
            this.UpdateImageVisibility(imageDatas, false);

            // If the current image was among those hidden, the first visible image becomes
            // current.
            this.EnsureSelectedImageExist();

            // The same ImageData list is stored, so undo and redo later switch visibility on
            // exactly these objects.
            this._undoManager.AddOperation(new UndoableOperation(undoableOperation, imageDatas));
        }

        /// <summary>
        /// Returns quietly when there is nothing to undo; otherwise the images come back visible
        /// and marked selected.
        /// </summary>
        public void UndoRemoveImages()
        {
            UndoableOperation operation = this._undoManager.Undo();
            if (operation == null)
            {
                return;
            }

            UpdateImageVisibility(operation.Images, true);
        }

        /// <summary>
        /// Hides the images of the redone operation again; unlike RemoveImages, it does not re-pick
        /// the current image.
        /// </summary>
        public void RedoRemoveImages()
        {
            UndoableOperation operation = this._undoManager.Redo();
            if (operation == null)
            {
                return;
            }

            this.UpdateImageVisibility(operation.Images, false);
        }

        /// <summary>
        /// Sets IsHidden and IsSelected on the ImageData only, with IsSelected following
        /// visibility; SelectedImages is not touched here.
        /// </summary>
        private void UpdateImageVisibility(List<ImageData> images, bool isVisible)
        {
            foreach (var image in images)
            {
                image.IsHidden = !isVisible;
                image.IsSelected = isVisible;
            }

            // The project is told about all images in one call after the flags are set.
            this._projectManager.CurrentProject.ImageVisibilityChanged(images, isVisible);
        }


        /// <summary>
        /// Treats a null current image, a hidden one, or one no longer in Images as removed, and
        /// replaces it with the first visible image.
        /// </summary>
        private void EnsureSelectedImageExist()
        {
            bool isSelectedImageRemoved = false;
            if (CurrentSelectedImage == null)
            {
                isSelectedImageRemoved = true;
            }
            else
            {
                isSelectedImageRemoved |= CurrentSelectedImage.ImageData.IsHidden;
                isSelectedImageRemoved |= !Images.Contains(CurrentSelectedImage);
            }

            if (isSelectedImageRemoved)
            {
                // Becomes null when Images is empty or every image is hidden; a non-null choice is
                // added to SelectedImages by the property setter.
                CurrentSelectedImage = Images.FirstOrDefault(i => !i.ImageData.IsHidden);
            }
        }

        private void SubscribeToDataEvents()
        {
            _dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);

            // The EventId values double as client ids, so HandleDataEvent can tell the two
            // subscriptions apart.
            _uiConfigurationEventGroup.ImageSortOptionChanged.Subscribe(_dataEventDispatcher, (int)EventId.kImageSortOptionChanged);
            _uiConfigurationEventGroup.UpdateImageSorting.Subscribe(_dataEventDispatcher, (int)EventId.kUpdateImageSorting);
        }

        /// <summary>
        /// Both events are handled the same way: the settings are parsed again and Images is sorted
        /// again.
        /// </summary>
        public void HandleDataEvent(int clientId, DataEventBase dataEvent)
        {
            switch ((EventId)clientId)
            {
                case EventId.kImageSortOptionChanged:
                case EventId.kUpdateImageSorting:
                {
                    Enum.TryParse(_uiConfigurationEventGroup.SelectedImageSortOption.Value, out ImageSortBy);
                    Enum.TryParse(_uiConfigurationEventGroup.SelectedImageSortDirection.Value, out this._sortDirection);
                    SortImagesBy(ImageSortBy, this._sortDirection);
                    // Set after sorting; the setter resets Images, so bindings keyed on the sort
                    // property refresh.
                    SortContextProperty = GetPropertyName(ImageSortBy);
                    if (ImageSortBy == ImageSortOption.ExifTime || ImageSortBy == ImageSortOption.SerialNo)
                    {
                        _uiConfigurationEventGroup.IsImageSortDirty.Data = false;
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// The integer values are used as data-event client ids in SubscribeToDataEvents.
        /// </summary>
        enum EventId
        {
            kImageSortOptionChanged,
            kUpdateImageSorting,
        }

        // -----------------------------
        // ----- Selected Images -------
        // -----------------------------

        public void SaveCurrentProjectToDb()
        {
            this._projectManager.CurrentProject.SaveChangesToDb();
        }

        /// <summary>
        /// A null file is ignored, and a file already in the list only has its flag set again. Pass
        /// updateDB false when batching, then save once.
        /// </summary>
        public void SelectImageAdd(ImageFile imageFile, bool updateDB = true)
        {
            if (imageFile == null)
            {
                return;
            }

            if (SelectedImages.Contains(imageFile))
            {
                imageFile.IsSelected = true;
                return;
            }

            SelectedImages.Add(imageFile);
            imageFile.IsSelected = true;

            if (updateDB)
            {
                this._projectManager.CurrentProject.SaveChangesToDb();
            }
        }

        /// <summary>
        /// A file not in the list still gets IsSelected cleared, so its flag matches the list.
        /// </summary>
        public void SelectImageRemove(ImageFile imageFile, bool updateDB = true)
        {
            if (!SelectedImages.Contains(imageFile))
            {
                imageFile.IsSelected = false;
                return;
            }

            SelectedImages.Remove(imageFile);
            imageFile.IsSelected = false;

            if (updateDB)
            {
                this._projectManager.CurrentProject.SaveChangesToDb();
            }
        }

        /// <summary>
        /// With no anchor, selects the first image; at the end it returns null and leaves the
        /// selection as it is. With 5 images and the anchor at index 4, index 5 is not below 5, so
        /// it returns null.
        /// </summary>
        public ImageFile SelectNext()
        {
            if (Images.Count == 0)
            {
                return null;
            }

            //Defaults to the first image
            var selection = Images[0];

            if (_lastSelectedImage != null)
            {
                // If the anchor is no longer in Images, IndexOf gives -1, so index 0 is chosen.
                int newSelection = Images.IndexOf(_lastSelectedImage) + 1;
                if (newSelection >= Images.Count)
                {
                    return null;
                }

                selection = Images[newSelection];
            }

            SelectOne(selection);
            return selection;
        }

        /// <summary>
        /// At the first image, or when the anchor is missing (-1 - 1 = -2), it returns null without
        /// changing the selection.
        /// </summary>
        public ImageFile SelectPrevious()
        {
            if (Images.Count == 0)
            {
                return null;
            }
            ImageFile selection = Images[0];
            if (_lastSelectedImage != null)
            {
                int newSelection = Images.IndexOf(_lastSelectedImage) - 1;
                if (newSelection < 0)
                {
                    return null;
                }

                selection = Images[newSelection];
            }

            SelectOne(selection);
            return selection;
        }

        /// <summary>
        /// Moves up one grid row by subtracting columnCount. With 3 columns, index 7 goes to 4, and
        /// index 1 gives -2, so nothing changes.
        /// </summary>
        public void SelectAbove(int columnCount)
        {
            if (Images.Count == 0)
            {
                return;
            }

            int indexToSelect = 0;
            if (CurrentSelectedImage != null)
            {
                // A current image that is not in Images gives IndexOf -1, which stays negative, so
                // nothing is selected.
                indexToSelect = Images.IndexOf(CurrentSelectedImage) - columnCount;
            }

            if (indexToSelect < 0)
            {
                return;
            }

            SelectOne(Images[indexToSelect]);
        }

        /// <summary>
        /// Moves down one grid row. With 6 images and 3 columns, index 2 goes to 5, and index 4
        /// gives 7, which is past the last index 5, so nothing changes.
        /// </summary>
        public void SelectBelow(int columnCount)
        {
            if (Images.Count == 0)
            {
                return;
            }

            int indexToSelect = 0;
            if (CurrentSelectedImage != null)
            {
                indexToSelect = Images.IndexOf(CurrentSelectedImage) + columnCount;
            }

            if (indexToSelect > (Images.Count - 1))
            {
                return;
            }

            SelectOne(Images[indexToSelect]);
        }

        /// <summary>
        /// Shows a busy cursor only above 500 images. Each image is added without saving, and a
        /// single save follows the loop.
        /// </summary>
        public void SelectAll()
        {
            UiBusyCursor busyCursor = null;
            if (Images.Count > 500)
            {
                busyCursor = new UiBusyCursor();
            }

            foreach (var image in Images)
            {
                SelectImageAdd(image, false);
            }

            var imagesToSave = SelectedImages.Select(img => img.ImageData).ToList();
            _projectManager.CurrentProject.SaveChangesToDb();

            // busyCursor is null for 500 images or fewer, hence the null-conditional Dispose.
            busyCursor?.Dispose();
        }

        public void ClearSelectedImages()
        {
            ClearSelectedImages(true);
        }

        /// <summary>
        /// Clears each image's flag before emptying the list, because after Clear the images could
        /// no longer be reached to reset them.
        /// </summary>
        public void ClearSelectedImages(bool updateDb)
        {
            foreach (var image in SelectedImages)
            {
                image.IsSelected = false;
            }

            var imagesToUpdate =
                SelectedImages.Select(img => img.ImageData).ToList();

            SelectedImages.Clear();

            if (updateDb)
            {
                this._projectManager.CurrentProject.SaveChangesToDb();
            }
        }

        /// <summary>
        /// Clears without saving, and SelectImageAdd then saves once. The CurrentSelectedImage
        /// setter calls SelectImageAdd again, which is harmless because of its Contains check.
        /// </summary>
        public void SelectOne(ImageFile image)
        {
            if (image == null)
            {
                return;
            }

            ClearSelectedImages(false);
            SelectImageAdd(image);
            _lastSelectedImage = image;
            CurrentSelectedImage = _lastSelectedImage;
        }

        // ------------------------------
        // ----- Synchronization --------
        // ------------------------------

        public void PauseAddingImages()
        {
            // Only sets the flag; already queued images stay pending.
            _isAddingPaused = true;
        }

        public void ResumeAddingImages()
        {
            // Does not flush the queue; FlushQueuedImagesAsync must be called to move pending
            // images into ImageList.
            _isAddingPaused = false;
        }

        public void SetForceImmediate(bool value)
        {
            _forceImmediate = value;
        }

        /// <summary>
        /// Does nothing when the queue is empty. The queue is copied and cleared before any await,
        /// so images queued during the await go into the next batch instead of being added twice.
        /// </summary>
        public async Task FlushQueuedImagesAsync()
        {
            if (_pendingImages.Count == 0) return;
            var pending = new System.Collections.Generic.List<ImageFile>(_pendingImages);
            _pendingImages.Clear();
            QueuedImageCount = 0;

            VirtualizingWrapPanel.ResetMeasureStats();
            // Uses one bulk add for more than two images or when sorting is on. Two images with
            // sorting off give two single AddAsync calls.
            if (pending.Count > 2 || SortImagesWhenAdded)
                await ImageList.AddListAsync(pending);
            else
                foreach (ImageFile img in pending) await ImageList.AddAsync(img);

            if (SortImagesWhenAdded) SortImages();
            CheckForPreviews();
            RaiseOnImagesChanged();

            var addedImages = new System.Collections.Generic.List<ImageData>();
            foreach (ImageFile img in pending) addedImages.Add(img.ImageData);
            // Listeners are told about the flushed images with the forced flag false, after
            // sorting and the preview check.
            Execute.BeginOnUIThread(() => ImagesAddedEvent?.Invoke(addedImages, false));

            VirtualizingWrapPanel.LogMeasureStats();
        }

        /// <summary>
        /// RefreshAsync is started but not awaited, so the refresh may finish after this returns.
        /// </summary>
        public void OnImagesChanged()
        {
            ImageList.RefreshAsync();
        }

        // ------------------------------
        // ----- Project Event Handlers -
        // ------------------------------

        void OnProjectImagesAddedEvent(ProjectData project, System.Collections.Generic.List<ImageData> imageDataList, bool forceAdd)
        {
            // Either the global force flag or the event's own flag bypasses pausing. The work is
            // marshalled to the UI thread because ImageList and Images are changed there.
            bool forceImmediate = _forceImmediate || forceAdd;
            Execute.OnUIThreadAsync(async () => await OnProjectImagesAdded(project, imageDataList, forceImmediate));
        }

        /// <summary>
        /// This function assumes that the caller is on the UI thread.
        /// </summary>
        async Task OnProjectImagesAdded(ProjectData project, System.Collections.Generic.List<ImageData> imageDataList, bool forceImmediate)
        {
            // Measure statistics are reset here and logged at the end, so they cover only this
            // batch.
            VirtualizingWrapPanel.ResetMeasureStats();
            var imageFileList = new System.Collections.Generic.List<ImageFile>();

            foreach (ImageData imageData in imageDataList)
            {
                // Each ImageData gets a new wrapper; existing wrappers are not looked up.
                var imageFile = new ImageFile(imageData, _uiConfigurationEventGroup);

                imageFileList.Add(imageFile);
            }

            // While paused, the images are only queued. The preview thread and ImagesChangedEvent
            // still run, but ImagesAddedEvent waits for the flush.
            if (_isAddingPaused && !forceImmediate)
            {
                _pendingImages.AddRange(imageFileList);
                QueuedImageCount = _pendingImages.Count;
                CheckForPreviews();
                RaiseOnImagesChanged();
                return;
            }

            // Same bulk-versus-single rule as in FlushQueuedImagesAsync.
            if (imageFileList.Count > 2 || SortImagesWhenAdded)
            {
                await ImageList.AddListAsync(imageFileList);
            }
            else
            {
                foreach (var imageFile in imageFileList)
                {
                    await ImageList.AddAsync(imageFile);
                }
            }

            if (SortImagesWhenAdded)
            {
                SortImages();
            }

            CheckForPreviews();
            RaiseOnImagesChanged();


            // Posted after sorting and the preview wake-up, carrying the original ImageData list
            // and the effective force flag.
            Execute.BeginOnUIThread(() => ImagesAddedEvent?.Invoke(imageDataList, forceImmediate));

            VirtualizingWrapPanel.LogMeasureStats();
        }

        /// <summary>
        /// This function assumes that the caller is on the UI thread.
        /// </summary>
        async void OnProjectImagesRemovedEvent(ProjectData project, System.Collections.Generic.List<ImageData> imageDataList)
        {
            // Removal is requested with newly built wrappers of the removed ImageData, not with
            // the instances held in Images.
            var imageFileList = new System.Collections.Generic.List<ImageFile>();

            foreach (ImageData imageData in imageDataList)
            {
                var imageFile = new ImageFile(imageData, _uiConfigurationEventGroup);

                imageFileList.Add(imageFile);
            }

            // Awaited, so EnsureSelectedImageExist below runs after the removal has finished.
            await ImageList.RemoveListAsync(imageFileList);

            EnsureSelectedImageExist();

            this.RaiseOnImagesChanged();

            // Listeners receive the original ImageData list after the removal and the selection
            // check.
            Execute.BeginOnUIThread(() => ImagesRemovedEvent?.Invoke(imageDataList));
        }

        /// <summary>
        /// This function assumes that the caller is on the UI thread.
        /// </summary>
        void OnProjectImagesClearEvent(ProjectData project)
        {
            // ClearAsync is not awaited, so the changed and cleared events may be posted before
            // the clear has completed.
            ImageList.ClearAsync();

            this.RaiseOnImagesChanged();

            Execute.BeginOnUIThread(() => ImagesClearedEvent?.Invoke());
        }

        /// <summary>
        /// This function assumes that the caller is on the UI thread.
        /// </summary>
        void OnProjectImagesChangedEvent(ProjectData project)
        {
            // Existing wrappers are indexed by path so that images still in the project keep their
            // ImageFile instances. Dictionary.Add throws if two images in Images share a path.
            Dictionary<string, ImageFile> existingFiles = new Dictionary<string, ImageFile>();

            foreach (var fileinfo in Images)
            {
                existingFiles.Add(fileinfo.ImageData.AbsoluteRawPath, fileinfo);
            }

            Images.Clear();


            var imageDataList = project.GetImages(true);

            // For an empty project, the navigation anchor is dropped and the view refreshed;
            // sorting and preview checks are skipped.
            if (!imageDataList.Any())
            {
                this._lastSelectedImage = null;
                OnImagesChanged();
                RaiseOnImagesChanged();
                return;
            }

            // The selection is rebuilt from each ImageData.IsSelected below, without saving to the
            // database.
            SelectedImages.Clear();

            foreach (var imgData in imageDataList)
            {
                ImageFile imgFile;
                if (!existingFiles.TryGetValue(imgData.AbsoluteRawPath, out imgFile))
                {
                    imgFile = new ImageFile(imgData, _uiConfigurationEventGroup);
                }

                if (imgData.IsSelected)
                {
                    this.SelectImageAdd(imgFile, false);
                }
                else
                {
                    SelectImageRemove(imgFile, false);
                }

                // Quality is always taken from the data, even on reused wrappers.
                imgFile.Quality = imgData.Quality;

                Images.Add(imgFile);
            }

            // SortImages already refreshes ImageList, so the refresh is only called directly when
            // sorting is off.
            if (SortImagesWhenAdded)
            {
                SortImages();
            }
            else
            {
                OnImagesChanged();
            }

            CheckForPreviews();
            RaiseOnImagesChanged();

        }

        /// <summary>
        /// This function assumes that the caller is on the UI thread.
        /// </summary>
        void OnProjectImageContentChangedEvent(ProjectData project)
        {
        }


        // ------------------------------
        // ----- Preview Handling -------
        // ------------------------------

        public void GeneratePreviews(int firstIndex, int lastIndex)
        {
            // Range is inclusive, and both indexes must be valid for Images, since the indexer is
            // used without a bounds check.
            var previewImages = new System.Collections.Generic.List<ImageFile>();

            for (int i = firstIndex; i <= lastIndex; ++i)
            {
                ImageFile imageData = Images[i];

                // Only images whose preview is marked not available, and whose preview was not
                // newly created, are queued.
                if (!imageData.IsNewPreviewCreated && imageData.ImageData.PreviewState == PreviewState.PreviewNotAvailable)
                {
                    previewImages.Add(imageData);
                }
            }

            if (previewImages.Count > 0)
            {
                // Near the top the order is kept, at the end it is reversed (a,b,c becomes c,b,a),
                // and otherwise the middle is taken repeatedly: a,b,c,d,e becomes c,d,b,e,a.
                if (firstIndex == 0)
                {
                    _previewGenerator.Prioritize(previewImages);
                }
                else if (lastIndex == Images.Count - 1)
                {
                    var newPreviewImages = new System.Collections.Generic.List<ImageFile>();
                    while (previewImages.Count > 0)
                    {
                        var lastIndex2 = previewImages.Count - 1;
                        newPreviewImages.Add(previewImages[lastIndex2]);
                        previewImages.RemoveAt(lastIndex2);
                    }

                    _previewGenerator.Prioritize(newPreviewImages);
                }
                else
                {
                    var newPreviewImages = new System.Collections.Generic.List<ImageFile>();
                    while (previewImages.Count > 0)
                    {
                        // Integer division picks the upper middle for even counts, e.g. count 4
                        // gives index 2.
                        var middleIndex = previewImages.Count / 2;
                        newPreviewImages.Add(previewImages[middleIndex]);
                        previewImages.RemoveAt(middleIndex);
                    }
                    _previewGenerator.Prioritize(newPreviewImages);
                }
            }
        }

        /// <summary>
        /// If necessary, create the preview image generation thread and start it.
        /// </summary>
        private void CheckForPreviews()
        {
            // The thread is created once, on first use. As a background thread it does not keep
            // the process alive, and it runs at below-normal priority.
            if (_previewThread == null)
            {
                _previewThread = new Thread(CheckForPreviewsMain)
                {
                    IsBackground = true,
                    Priority = ThreadPriority.BelowNormal
                };

                _previewThread.Start();
                System.Threading.Thread.Sleep(2);
            }

            // Called on every add or change so that a new preview pass starts even when the thread
            // already exists.
            _startPreviewThread.Set();
        }

        /// <summary>
        /// Find all the images with missing Previews, and build a thumbnail preview for that image.
        /// </summary>
        private void CheckForPreviewsMain()
        {
            // Loops for the thread's lifetime; each pass waits for a Set from CheckForPreviews.
            while (true)
            {
                _startPreviewThread.WaitOne();


                //Get the list of all PreviewImages that we need to load in this thread
                List<ImageFile> previewImages = new List<ImageFile>();
                // Images is read inside Execute.OnUIThread, which blocks this thread until the
                // query has run on the UI thread.
                Execute.OnUIThread(() =>
                                   {
                                       previewImages = Images.Where(i => i.ImageData.PreviewState == PreviewState.Unknown && !i.IsNewPreviewCreated).ToList();
                                   });

                foreach (var fileinfo in previewImages)
                {
                    // The value is discarded; only the Preview getter runs, on this background
                    // thread, for each image whose state was Unknown.
                    var preview = fileinfo.ImageData.Preview;
                }

                //Get the list of all PreviewImages that we need to generate in the PreviewGenerator
                Execute.OnUIThread(() =>
                                   {
                                       // The query runs again after the getters above, so it sees
                                       // any preview states they changed.
                                       previewImages = Images.Where(i => i.ImageData.PreviewState == PreviewState.PreviewNotAvailable && !i.IsNewPreviewCreated).ToList();
                                   });

                // Replaces the generator's list with all images still lacking a preview.
                _previewGenerator.ImageList = previewImages;
            }
        }

        public int IndexOf(ImageFile imageFile)
        {
            return Images.IndexOf(imageFile);
        }

        /// <summary>
        /// Returns null for an out-of-range index instead of throwing; any other failure is logged
        /// and also yields null.
        /// </summary>
        public ImageFile ImageAt(int index)
        {
            try
            {
                if (index < 0 || index >= Images.Count)
                {
                    return null;
                }
                return Images[index];
            }
            catch (Exception e)
            {
                Logger.LogWarning($"ImageFileManager: ImageAt fail to grab at index:{index}. image count: {Images.Count}. {e.Message}");
                return null;
            }
        }

        public bool ImagesContains(ImageFile imageFile)
        {
            return Images.Contains(imageFile);
        }

        // ------------------------------
        // ---------- Quality -----------
        // ------------------------------

        public event Action<ImageFile> CurrentSelectedImageChangedEvent;

        /// <summary>
        /// Applies one quality value to every selected image and saves once, even when no value
        /// changed.
        /// </summary>
        public void SetQuality( int quality){
          foreach (var imageFile in SelectedImages)
          {
              if (imageFile.Quality != quality)
              {
                  imageFile.Quality = quality;
                  // The change is announced under the name "ImageFile".
                  NotifyOfPropertyChange(nameof(ImageFile));
              }
          }
          var imagesToUpdate =
                            SelectedImages.Select(img => img.ImageData).ToList();

          this._projectManager.CurrentProject.SaveChangesToDb();
        }
        /// <summary>
        /// A null file is skipped, but the save still runs.
        /// </summary>
        public void SetQuality(ImageFile imageFile, int quality)
        {          
            if (imageFile !=null)
            { 
            if (imageFile.Quality != quality)
            {
                imageFile.Quality = quality;
                NotifyOfPropertyChange(nameof(ImageFile));
            }
            }
           this._projectManager.CurrentProject.SaveChangesToDb();

         }
        // ------------------------------
        // ----- General Properties -----
        // ------------------------------

        public ImageFile CurrentSelectedImage
        {
            get => _currentSelectedImage;
            set
            {
                // Setting the same instance again does nothing, so no event is raised.
                if (_currentSelectedImage != value)
                {
                    // A non-null new value is flagged and added to SelectedImages without saving.
                    if (Set(ref _currentSelectedImage, value)
                        && value != null)
                    {
                        _currentSelectedImage.IsSelected = true;
                        SelectImageAdd(_currentSelectedImage, false);
                    }

                    // The event is raised on the UI thread for every change, including a change to
                    // null.
                    Execute.OnUIThread(
                        () =>
                        {
                            CurrentSelectedImageChangedEvent?.Invoke(value);
                        });
                }
            }
        }

        public ImageFile LastSelectedImage
        {
            get => _lastSelectedImage;
            // Unlike CurrentSelectedImage, this setter touches neither SelectedImages nor any
            // flags.
            set => Set(ref _lastSelectedImage, value);
        }

        public AsyncVirtualizingCollection<ImageFile> ImageList
        {
            get => _imageList;
            // Set raises change notification, so bindings follow a replaced collection.
            set => Set(ref _imageList, value);
        }

        public bool HasImages => Images.Count > 0;

        public ImageFileProvider ImageProvider;

        /// <summary>
        /// Number of images waiting for a flush; only this class changes it.
        /// </summary>
        public int QueuedImageCount
        {
            get => _queuedImageCount;
            private set => Set(ref _queuedImageCount, value);
        }
        public string SortContextProperty
        {
            get => _sortContextProperty;
            set
            {
                // Images.Reset runs on every assignment, even when Set reports no change.
                Set(ref _sortContextProperty, value);
                this.Images.Reset();
            }
        }

        public void RaiseOnImagesChanged()
        {
            // Posted asynchronously, so handlers run after the current UI work finishes.
            Execute.BeginOnUIThread(() => ImagesChangedEvent?.Invoke());
        }

        /// <summary>
        /// Restored images are appended at the end without sorting; any that are already in Images
        /// are skipped.
        /// </summary>
        public void RestoreImages(){
            foreach (var item in this.ProcessedImages)
            {
                if (!Images.Contains(item))
                {
                    this.Images.Add(item);
                }
            }
            this.ProcessedImages.Clear();
            this.OnImagesChanged();
        }
        public void MoveImageToProcessedImages(ImageFile imageFile)
        {
            // The image is moved even if Images did not contain it, and ImageList is refreshed
            // afterwards.
            Images.Remove(imageFile);
            ProcessedImages.Add(imageFile);
            this.OnImagesChanged();
        }
        #endregion
    }
}

/*
 * Acts as the view model for a virtualized grid of image thumbnails, delegating the image list,
 * the selection and the sort setting to a shared ImageFileManager. Mouse handlers turn clicks,
 * with Ctrl and Shift state, into selection changes on the manager, and every image gets its
 * context menu entries when the manager reports changed images. Configuration changes arrive as
 * data events through a dispatcher created in the constructor, and thumbnail width drives item
 * size, which is pushed to the wrap panel once the panel has loaded. The panel's visible-range
 * events ask the manager to generate previews for just those indexes. Scrolling needs AttachView
 * to run first, because that is what sets the list view. Two multi-value converters and an
 * in-place sortable collection support the bindings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Input;
using Caliburn.Micro;
using System.ComponentModel;
using System.Collections.Specialized;
using InSight.ImageFiles;
using WpfToolkit.Controls;
using InSight.VirtualizationPanel;
using InSight.Virtualization;
using P1WindowsFoundation.KeyboardManager;
using P1Infrastructure.Logging;
using P1Infrastructure.DataEvents;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using InSight.Preview;
using InSight.EventGroups;
using System.Diagnostics;


namespace InSight.UiImagesPanel
{
	class ImagesPanelViewModel : Screen, IDataEventHandler, IViewAware
	{
		public bool CanDeselectImage { get; set; } = true;
		/// <summary>
		/// Each value is passed as a client id to Subscribe and cast back in HandleDataEvent, so
		/// these numbers must stay in step with that switch.
		/// </summary>
		private enum EventId { kThumbnailWidth, kImageSortOptionChanged, kAutomaticallyCreatePreviews, kSaveCreatedPreviewsAsJpegs, kUpdateImageSorting, kAnimationChanged };
		/// <summary>
		/// Zero means the width follows the configuration; a positive value pins it and
		/// HandleDataEvent ignores configuration width changes.
		/// </summary>
		private int _fixedThumbnailWidth;
		private System.Windows.Controls.Orientation _orientation;
		private VirtualizationCacheLengthUnit _cacheUnit = VirtualizationCacheLengthUnit.Page;
		private VirtualizationCacheLength _cacheLength = new VirtualizationCacheLength(1);
		private VirtualizationMode _virtualizationMode = VirtualizationMode.Recycling;
		private Orientation _orientationGroupPanel = Orientation.Vertical;
		private WpfToolkit.Controls.SpacingMode _spacingMode = WpfToolkit.Controls.SpacingMode.Uniform;
		private bool _stretchItems = false;
		private System.Windows.Controls.ScrollUnit _scrollUnit;
		private double _scrollLineDelta = 16;
		private double _mouseWheelDelta = 48;
		private int _scrollLineDeltaItem = 1;
		private int _mouseWheelDeltaItem = 3;
		private ScrollBarVisibility _horizontalScrollBarVisibility = ScrollBarVisibility.Auto;
		private ScrollBarVisibility _verticalScrollBarVisibility = ScrollBarVisibility.Auto;
		private Size _itemSize = Size.Empty;
		/// <summary>
		/// Replaced in the constructor by the configured width before any binding reads it.
		/// </summary>
		private double _thumbnailWidth = 640;
		private System.Guid _lastGuid = Guid.Empty;
		private bool _sortIsDirty = false;
		private InSight.VirtualizationPanel.VirtualizingWrapPanel _virtualizingWrapPanel;


		/// <summary>
		/// Receives the image to show; every call in this class passes true as the second argument.
		/// </summary>
		private readonly Action<ImageFile, bool> _selectImageForViewing;
		private readonly ImageFileManager _imageFileManager;
		/// <summary>
		/// Set on right mouse down and cleared by ViewImage and the Mark methods once they use it,
		/// so each context menu action works on the image that was right-clicked.
		/// </summary>
		private ImageFile _rightClickedImage;
		private ImagesPanelView _imagesPanelView;
		private System.Windows.Controls.ListView _listView;
		/// <summary>
		/// Snapshot taken on each mouse down of the prior selection, the clicked image's selected
		/// state and the anchor image, so RestoreMouseSelectionImageStates can roll the selection
		/// back.
		/// </summary>
		private ImageFile _mouseLatestSelectedImageTemp;
		private bool _mouseLatestImageIsSelected;
		private List<ImageFile> _mouseSelectedImagesTemp = new List<ImageFile>();
		private readonly PreviewGenerator _previewGenerator;
		private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;

		/// <summary>
		/// Kept in a field so the subscriptions made with it have a handler that lives as long as
		/// this view model.
		/// </summary>
		private DataEventDispatcher _dataEventDispatcher;

		/// <summary>
		/// ThumbnailWidth is set before any panel exists, so its SetItemSize call is skipped and
		/// the size reaches the panel later in OnVirtualWrapPanelLoaded.
		/// </summary>
		public ImagesPanelViewModel(PreviewGenerator previewGenerator, ImageFileManager imageFileManager,
			Action<ImageFile, bool> selectImageForViewing, UiConfigurationEventGroup uiConfigurationEventGroup)
		{
			this._previewGenerator = previewGenerator;
			this._imageFileManager = imageFileManager;
			this._selectImageForViewing = selectImageForViewing;
			this._uiConfigurationEventGroup = uiConfigurationEventGroup;
			ThumbnailWidth = _uiConfigurationEventGroup.ThumbnailWidth.Data;
			SubscribeToDataEvents();

			this._imageFileManager.PropertyChanged += ImageFileManagerPropertyChanged;
			_imageFileManager.ImagesChangedEvent += OnImagesChangedEvent;
		}

		public void OnSelectAll()
		{
			_imageFileManager.SelectAll();
		}

		public void OnSelectNone()
		{
			_imageFileManager.ClearSelectedImages();
		}

		/// <summary>
		/// Only images whose menu is still empty get entries, so images already present keep their
		/// menus. EnableRating is read here, so images that already have a menu do not change when
		/// it is toggled later.
		/// </summary>
		private void OnImagesChangedEvent()
		{
			foreach (var item in _imageFileManager.Images)
			{
				if (item.ContextMenuItemsList.Count <= 0)
				{
					AddContextMenuShortcuts(item, "Open", new System.Action(ViewImage), Key.Enter);
					AddContextMenuShortcuts(item, "Select All", new System.Action(OnSelectAll), Key.A, ModifierKeys.Control);
					AddContextMenuShortcuts(item, "Select None", new System.Action(OnSelectNone), Key.D, ModifierKeys.Control);
					if (EnableRating)
					{
						AddContextMenuShortcuts(item, "Mark Image Good", new System.Action(MarkGood));
						AddContextMenuShortcuts(item, "Mark Image Bad", new System.Action(MarkBad));
						AddContextMenuShortcuts(item, "Mark Image Clear", new System.Action(MarkClear));
					}
				}
			}
			this.NotifyOfPropertyChange("ImageList");
		}

		/// <summary>
		/// A title that is already in the image's menu is skipped. The action is stored as a
		/// Caliburn.Micro message string built from the method name, so it must be a named method
		/// of this view model, and renaming ViewImage, OnSelectAll, OnSelectNone or the Mark
		/// methods changes what the menu entry calls.
		/// </summary>
		private void AddContextMenuShortcuts(ImageFile image, string title, System.Action action,
			Key key = Key.None, ModifierKeys modifier = ModifierKeys.None)
		{
			if(image.ContextMenuItemsList.Any(item => item.Title == title))
			{
				return;
			}
			KeyboardUtils keyboardUtils = new KeyboardUtils();
			image.ContextMenuItemsList.Add(
				new ContextMenuShortcutObject() 
				{ 
					Key = keyboardUtils.ConvertKeysToString(key, modifier),
                    Title = title,
                    Action= "[Event Click] = [Action " + action.Method.Name + "()]"
                }
			);
		}


		public ImageFile CurrentSelectedImage
		{
			get
			{
				return this._imageFileManager.CurrentSelectedImage;
			}
		}

		/// <summary>
		/// Every manager property change is re-raised under the same name, so bindings to
		/// same-named properties here, such as ImageList or SortContextProperty, refresh as well.
		/// </summary>
		private void ImageFileManagerPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			this.NotifyOfPropertyChange(e.PropertyName);
			if (e.PropertyName == "CurrentSelectedImage")
			{
				// Scrolls to the manager's last selected image, which is the anchor and can differ
				// from the current image.
				EnsureSelectedIsVisible(); 
				this.NotifyOfPropertyChange("CurrentSelectedImage");
			}
		}

		public void Render()
		{
			this.NotifyOfPropertyChange("ImageList");
		}

		/// <summary>
		/// Raised by the panel's Loaded event. It caches the panel for later size updates and
		/// pushes the item size that was computed before the panel existed.
		/// </summary>
		public void OnVirtualWrapPanelLoaded(object sender, Object e)
		{			
			InSight.VirtualizationPanel.VirtualizingWrapPanel	wrapPanel = sender as InSight.VirtualizationPanel.VirtualizingWrapPanel;
			if (wrapPanel != null)
			{
				this._virtualizingWrapPanel = wrapPanel;
				this._virtualizingWrapPanel.VisibleItemsEvent += this.OnItemsVisible;

				ItemSize = new Size(ItemWidth, ItemHeight);
				_virtualizingWrapPanel?.SetItemSize(ItemSize);
			}
		}

		/// <summary>
		/// The visible index range goes straight to the manager, so previews are generated only for
		/// the items on screen.
		/// </summary>
		public void OnItemsVisible(object sender, object e)
		{
			VisibleItemsEventArgs args = e as VisibleItemsEventArgs;
			if (args != null)
			{
				_imageFileManager.GeneratePreviews(args.FirstIndex, args.LastIndex);
			}
		}

		/// <summary>
		/// Does nothing when the list is empty or no view has been attached, because _listView is
		/// still null then.
		/// </summary>
		public void ScrollToBottom()
		{
			int listSize	= this.ImageList?.Count ?? 0;
			if (ImageList != null && listSize > 0)
			{
				DataWrapper<ImageFile> previewItem = ImageList[listSize - 1];
				if (previewItem != null)
				{
					_listView?.ScrollIntoView(previewItem);
				}
			}
		}

		/// <summary>
		/// Depth-first search of the visual tree: it returns d itself if d is a ScrollViewer,
		/// otherwise the first one found by following children in order, or null if there is none.
		/// </summary>
		private static ScrollViewer FindScrollViewer(DependencyObject d)
		{
			if (d is ScrollViewer sv) return sv;
			for (int i = 0; i < VisualTreeHelper.GetChildrenCount(d); i++)
			{
				ScrollViewer? found = FindScrollViewer(VisualTreeHelper.GetChild(d, i));
				if (found != null) return found;
			}
			return null;
		}

		public event EventHandler<ViewAttachedEventArgs> ViewAttached;
		/// <summary>
		/// The handler is subscribed and the event raised at once, so _listView is resolved during
		/// the call. The handler then unsubscribes itself, so each AttachView call runs it only
		/// once.
		/// </summary>
		public void AttachView(object view, object context = null)
		{
			this._imagesPanelView = view as ImagesPanelView;
			ViewAttached += ImagesPanelViewAttached;
			this.ViewAttached?.Invoke(this, null);
		}

		/// <summary>
		/// Without a view of type ImagesPanelView it returns before unsubscribing, so the handler
		/// stays attached.
		/// </summary>
		private void ImagesPanelViewAttached(object sender, ViewAttachedEventArgs e)
		{
			if (this._imagesPanelView == null)
			{
				return;
			}
			this._listView = this._imagesPanelView.ImageListView;
			
			ViewAttached -= ImagesPanelViewAttached;
		}

		/// <summary>
		/// Returns the attached view whatever the context, so Caliburn.Micro reuses the single view
		/// given to AttachView.
		/// </summary>
		public override object GetView(object context = null)
		{
			return this._imagesPanelView;
		}

		/// <summary>
		/// Dispatcher.CurrentDispatcher ties event delivery to the thread that runs the
		/// constructor, so HandleDataEvent runs there at Normal priority and can touch bound
		/// properties.
		/// </summary>
		private void SubscribeToDataEvents()
		{
			this._dataEventDispatcher = new DataEventDispatcher(this,
					Dispatcher.CurrentDispatcher,
					DispatcherPriority.Normal);

			this._uiConfigurationEventGroup.ThumbnailWidth.Subscribe(this._dataEventDispatcher, (int)EventId.kThumbnailWidth);
			this._uiConfigurationEventGroup.AutomaticallyCreatePreviews.Subscribe(this._dataEventDispatcher, (int)EventId.kAutomaticallyCreatePreviews);
			this._uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Subscribe(this._dataEventDispatcher, (int)EventId.kSaveCreatedPreviewsAsJpegs);
		}

		/// <summary>
		/// Each case reads the current value from the configuration group instead of the event
		/// payload, so a late event still applies the latest setting.
		/// </summary>
		public void HandleDataEvent(int clientId, DataEventBase dataEvent)
		{
			switch ((EventId)clientId)
			{
				case EventId.kThumbnailWidth:
					{
						if(_fixedThumbnailWidth == 0)
						{
							ThumbnailWidth = _uiConfigurationEventGroup.ThumbnailWidth.Data;
						}
						break;
					}
				case EventId.kImageSortOptionChanged:
					{
						break;
					}
				case EventId.kAutomaticallyCreatePreviews:
					{
						_previewGenerator.AutomaticallyCreatePreviews = _uiConfigurationEventGroup.AutomaticallyCreatePreviews.Data;
						break;
					}
				case EventId.kSaveCreatedPreviewsAsJpegs:
					{
						_previewGenerator.GenerateJpegs = _uiConfigurationEventGroup.SaveCreatedPreviewsAsJpegs.Data;
						break;
					}
				default:
					break;
			}
		}

		/// <summary>
		/// A click on empty space clears the selection only when deselection is allowed and neither
		/// Ctrl nor Shift is held, so modifier clicks on the background keep a multi-selection.
		/// </summary>
		public void OnBackgroundClick()
		{
			if (!CanDeselectImage) return;

			bool ctrl = Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);
			bool shift = Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);

			if (!ctrl && !shift)
			{
				this._imageFileManager.ClearSelectedImages();
			}
		}

		/// <summary>
		/// The selection is snapshotted before it is changed, so the snapshot holds the state from
		/// before this click.
		/// </summary>
		public void OnMouseDown(object context)
		{
			ImageFile imageFile			= GetImageFile(context);
			if (imageFile == null)
			{
				Logger.LogWarning("ImageFile is not loaded when clicked");
				return;
			}
			Logger.LogDebug(imageFile.FileName + " clicked");

			bool ctrl					= Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);
			bool shift					= Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);

			SaveMouseSelectionImageStates(imageFile);
			DoMouseDownSingleClickLogic(imageFile, shift, ctrl);
		}

		/// <summary>
		/// The selected list is copied with ToList, so later changes to the manager's selection
		/// cannot change the snapshot. Each image's IsSelectedTemp records its flag at this moment.
		/// </summary>
		private void SaveMouseSelectionImageStates(ImageFile imageFile)
		{
			_mouseLatestImageIsSelected = imageFile.IsSelected;
			_mouseSelectedImagesTemp	= _imageFileManager.SelectedImages.ToList();
			foreach (ImageFile imageFileTemp in _mouseSelectedImagesTemp)
			{
				imageFileTemp.IsSelectedTemp = imageFileTemp.IsSelected;
			}
			_mouseLatestSelectedImageTemp = _lastSelectedImage;
		}

		/// <summary>
		/// Delegates to the manager, so the range anchor is shared with anything else that uses the
		/// same manager.
		/// </summary>
		private ImageFile _lastSelectedImage
		{
			get
			{
				return _imageFileManager.LastSelectedImage;
			}
			set
			{
				_imageFileManager.LastSelectedImage = value;
			}
		}

		/// <summary>
		/// Clicking the only selected image, or Ctrl-clicking a selected image in a
		/// multi-selection, deselects it if allowed and clears the anchor, which also sets the
		/// current image to null. Otherwise Shift adds a range, while a plain click on an
		/// unselected image replaces the selection, and the clicked image becomes the anchor. A
		/// plain click on one of several selected images falls to the else branch and keeps the
		/// others.
		/// </summary>
		private void DoMouseDownSingleClickLogic(ImageFile imageFile, bool shift, bool ctrl)
		{
			if (imageFile.IsSelected && _imageFileManager.SelectedImages.Count == 1 ||
				imageFile.IsSelected && _imageFileManager.SelectedImages.Count > 1 && ctrl)
			{
				if (CanDeselectImage)
				{
					_imageFileManager.SelectImageRemove(imageFile, false);
					_lastSelectedImage = null;
				}
			}
			else
			{
				if (shift)
				{
					// The range starts at the anchor, then at the current image, then at the first
					// image.
					ImageFile start = _lastSelectedImage ?? (_imageFileManager.CurrentSelectedImage ?? _imageFileManager.ImageAt(0));

					int startIndex = _imageFileManager.IndexOf(start);
					int endIndex = _imageFileManager.IndexOf(imageFile);

					// Makes the range run forward whichever way the user clicked: anchor 7 and
					// click 3 become 3..7, which selects five images on top of any existing
					// selection.
					if (endIndex < startIndex)
					{
						int tempEndIndex = endIndex;
						endIndex = startIndex;
						startIndex = tempEndIndex;
					}

					for (int index = startIndex; index <= endIndex; index++)
					{
						_imageFileManager.SelectImageAdd(_imageFileManager.ImageAt(index), false);
					}
				}
				else
				{
					if (!ctrl && !imageFile.IsSelected)
					{
						_imageFileManager.ClearSelectedImages(false);
					}
					_imageFileManager.SelectImageAdd(imageFile, false);
				}
				_lastSelectedImage = imageFile;
			}
			// The earlier calls pass false and only this last call passes true, for the anchor
			// alone.
			_imageFileManager.CurrentSelectedImage = _lastSelectedImage;
			_imageFileManager.SelectImageAdd(_lastSelectedImage, true);
		}

		/// <summary>
		/// Works only while a snapshot exists and empties it afterwards, so a second call does
		/// nothing. The clicked image's earlier selected state is applied to the manager's current
		/// image.
		/// </summary>
		private void RestoreMouseSelectionImageStates()
		{
			if (_mouseSelectedImagesTemp.Count > 0)
			{
				_imageFileManager.SelectedImages = _mouseSelectedImagesTemp.ToList<ImageFile>();
				foreach (ImageFile imageFileTemp in _imageFileManager.SelectedImages)
				{
					imageFileTemp.IsSelected = true;
					imageFileTemp.IsSelectedTemp = false;
				}
				_mouseSelectedImagesTemp.Clear();

				if (_imageFileManager.CurrentSelectedImage != null)
				{
					if (_mouseLatestImageIsSelected)
					{
						_imageFileManager.SelectImageAdd(_imageFileManager.CurrentSelectedImage, true);
					}
					_imageFileManager.CurrentSelectedImage.IsSelected = _mouseLatestImageIsSelected;
				}
			}
		}

		/// <summary>
		/// The current image is set before the callback, so the viewer and the grid agree on which
		/// image is current.
		/// </summary>
		public void OnImageDoubleClick(object context)
		{
			ImageFile imageFile = GetImageFile(context);
			if(imageFile == null)
			{
				return;
			}

			Logger.LogDebug(imageFile.FileName + " double clicked");
			this._imageFileManager.CurrentSelectedImage = imageFile;
			this._selectImageForViewing(this._imageFileManager.CurrentSelectedImage, true);
		}

		/// <summary>
		/// Only remembers the image; the context menu actions read it afterwards.
		/// </summary>
		public void OnMouseRightDown(object context, MouseEventArgs e)
		{
			ImageFile imageFile = GetImageFile(context);
			if (imageFile == null)
			{
				Logger.LogWarning("ImageFile is not loaded when clicked");
				return;
			}
			
			this._rightClickedImage = imageFile;
		}

		/// <summary>
		/// The result is truncated: a view 1400 wide with ItemWidth 680 gives 2 columns. It needs
		/// an attached view.
		/// </summary>
		public int GetViewColumnCount()
		{
			return (int)(this._imagesPanelView.ActualWidth / ItemWidth);
		}

		/// <summary>
		/// A pending right-clicked image wins and is consumed; otherwise the anchor image is
		/// opened, which can be null after a deselect.
		/// </summary>
		public void ViewImage()
		{
			if(this._rightClickedImage != null)
			{
				this._imageFileManager.CurrentSelectedImage = this._rightClickedImage;
				this._rightClickedImage = null;
			}
			else
			{
				this._imageFileManager.CurrentSelectedImage = this._lastSelectedImage;
			}
			this._selectImageForViewing(this._imageFileManager.CurrentSelectedImage, true);
		}

		/// <summary>
		/// Quality 1 is applied only to a right-clicked image. Without one, as when the action is
		/// not started from a right-click, nothing changes.
		/// </summary>
		public void MarkGood()
		{
			if (this._rightClickedImage != null)
			{
				this._imageFileManager.SetQuality(this._rightClickedImage, 1);
				this._rightClickedImage = null;
			}
		}

		/// <summary>
		/// Same flow as MarkGood, with quality -1.
		/// </summary>
		public void MarkBad()
		{
			if (this._rightClickedImage != null)
			{
				this._imageFileManager.SetQuality(this._rightClickedImage, -1);
				this._rightClickedImage = null;
			}
		}

		/// <summary>
		/// Same flow as MarkGood, with quality 0.
		/// </summary>
		public void MarkClear()
		{
			if (this._rightClickedImage != null)
			{
				this._imageFileManager.SetQuality(this._rightClickedImage, 0);
				this._rightClickedImage = null;
			}
		}

		public void EnsureSelectedIsVisible()
		{
			this.EnsureIsVisible(this._lastSelectedImage);
		}

		public void EnsureIsVisible(ImageFile imageFile)
		{
			// was giving off exceptions. There must be some lag in selecting a new file and throw an exception here
			try
			{
				if (ImageList == null || imageFile == null)
				{
					return;
				}
				// The manager's index is used directly as a position in ImageList, so the two must
				// stay in the same order. Indexes at or past the end are skipped.
				int index = this._imageFileManager.IndexOf(imageFile);
				if(index >= ImageList.Count)
				{
					return;
				}
				DataWrapper<ImageFile> item = ImageList[index];				
				if (item != null)
				{					
					_listView?.ScrollIntoView(item);
				}
			}
			catch 
			{			
			}
		}

		#region UI

		private Brush _droneCableBrush = Brushes.Transparent;
		public Brush DroneCableBrush
		{
			get { return this._droneCableBrush; }
			set { this.Set(ref this._droneCableBrush, value); }
		}

		private Brush _cogBrush = new SolidColorBrush(Color.FromArgb(255, 129, 129, 129));
		public Brush CogBrush
		{
			get { return this._cogBrush; }
			set { this.Set(ref this._cogBrush, value); }
		}

		/// <summary>
		/// Opens the image directly without changing the current selection, unlike
		/// OnImageDoubleClick.
		/// </summary>
		public void OnOpenImage(object context)
		{
			ImageFile imageFile = GetImageFile(context);
			if (imageFile == null)
			{
				return;
			}
			Logger.LogDebug("Open " + imageFile.FileName);
			this._selectImageForViewing(imageFile, true);
		}


		/// <summary>
		/// Selection moves to the next image before removal, so the current image is never the one
		/// removed.
		/// </summary>
		public void OnRemoveImage(object context)
		{
			var imageFile = GetImageFile(context);
            if (imageFile == null) return;

            if (_imageFileManager.CurrentSelectedImage == imageFile)
                _imageFileManager.SelectNext();

            _imageFileManager.OnRemoveImage(imageFile);
        }

		/// <summary>
		/// The clicked image only decides whether selection advances; every selected image is
		/// removed. Its flag is read before removal, since removal can change it.
		/// </summary>
		public void OnRemoveSelectedImages(object context)
		{
			var imageFile = GetImageFile(context);
            if (imageFile == null) return;
            bool isSelected = imageFile.IsSelected;
			this._imageFileManager.RemoveSelectedImages();
			if (isSelected)
			{
				_imageFileManager.SelectNext();
			}
		}

		/// <summary>
		/// Only images still held by the manager are shown. The path is quoted for the explorer
		/// /select switch, and a failure to start the process is logged instead of thrown.
		/// </summary>
		public void OnShowInFolder(object context)
		{
			var imageFile = GetImageFile(context);
            if (imageFile == null) return;

            if (this._imageFileManager.ImagesContains(imageFile))
			{
				try
				{
                    string path			= imageFile.ImageData.AbsoluteRawPath;
					System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + path + "\"");
                }
                catch (Exception e)
				{
					Logger.LogWarning("Could not show image " + imageFile.FileName + " in folder. " + e.Message);
				}
            }
		}

        /// <summary>
        /// Same as OnShowInFolder, but uses the path of the last processed output file.
        /// </summary>
        public void OnShowProcessedInFolder(object context)
        {
            var imageFile = GetImageFile(context);
            if (imageFile == null) return;

            if (this._imageFileManager.ImagesContains(imageFile))
            {
                try
                {
                    string path = imageFile.ImageData.LastProcessFilePath;
                    System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + path + "\"");
                }
                catch (Exception e)
                {
                    Logger.LogWarning("Could not show image " + imageFile.FileName + " in folder. " + e.Message);
                }
            }
        }

        /// <summary>
        /// Context values are the virtualized list's wrappers. Anything else, or a wrapper whose
        /// page has not loaded yet, gives null, and every caller returns early on null.
        /// </summary>
        private ImageFile GetImageFile(object dataWrapper)
		{
			DataWrapper<ImageFile> item	= dataWrapper as DataWrapper<ImageFile>;
			if (item != null)
			{
				return item.Data;
			}

			return null;
		}

		/// <summary>
		/// Every item gets the same size, derived from the thumbnail width.
		/// </summary>
		public Size GetSizeForItem(object item)
		{
			return new Size(ItemWidth, ItemHeight);
		}

		public double RectHeight
		{
			get
			{
				return this.ThumbnailHeight;
			}
		}
		/// <summary>
		/// Setting the width refreshes every dependent size and pushes ItemSize to the panel if it
		/// has loaded. For example, 640 gives a 480 thumbnail height and a 680 by 540 item.
		/// </summary>
		public double ThumbnailWidth
		{
			get
			{
				return this._thumbnailWidth;
			}
			set
			{
				this.Set(ref this._thumbnailWidth, value);
				NotifyOfPropertyChange("ThumbnailHeight");
				NotifyOfPropertyChange("ItemHeight");
				NotifyOfPropertyChange("ItemWidth");
				ItemSize = new Size(ItemWidth, ItemHeight);
				_virtualizingWrapPanel?.SetItemSize(ItemSize);
			}
		}

		/// <summary>
		/// Keeps a 4:3 aspect ratio: a width of 200 gives a height of 150.
		/// </summary>
		public double ThumbnailHeight
		{
			get
			{
				return _thumbnailWidth * 3.0 / 4.0;
			}
		}

		/// <summary>
		/// A thumbnail width of 200 gives 150 + 40 + 20 = 210.
		/// </summary>
		public double ItemHeight
		{
			get
			{
				return ThumbnailHeight + 40 + 20;
			}
		}

		public double ItemWidth
		{
			get
			{
				return _thumbnailWidth + 40;
			}
		}

		/// <summary>
		/// A positive value pins the width; zero or a negative value goes back to the configured
		/// width, and configuration events apply again only when the stored value is exactly zero.
		/// </summary>
		public int FixedThumbnailWidth
		{
			get
			{
				return this._fixedThumbnailWidth;
			}
			set
			{
				this._fixedThumbnailWidth = value;
				if(value > 0)
				{
                    this.ThumbnailWidth = this._fixedThumbnailWidth;
                }
				else
				{
                    this.ThumbnailWidth = _uiConfigurationEventGroup.ThumbnailWidth.Data;
                }
			}
		}

		/// <summary>
		/// The collection lives in the manager, so setting it here replaces the manager's list too.
		/// </summary>
		public AsyncVirtualizingCollection<ImageFile> ImageList
		{
			get
			{
				return _imageFileManager.ImageList;
			}
			set
			{
				_imageFileManager.ImageList = value;
				this.NotifyOfPropertyChange("ImageList");
			}
		}

		public bool EnableAddRemoveImages
		{
			get;
			set;
		}

		/// <summary>
		/// Read only when menus are built in OnImagesChangedEvent.
		/// </summary>
		public bool EnableRating
		{
			get;
			set;
		}
		public ImageFileManager ImageFileManager
		{
			get => _imageFileManager;
		}

		public System.Windows.Controls.Orientation Orientation
		{
			get
			{
				return this._orientation;
			}
			set
			{
				this.Set(ref this._orientation, value);
			}
		}

		public System.Windows.Controls.Orientation OrientationGroupPanel
		{
			get
			{
				return this._orientationGroupPanel;
			}
			set
			{
				this.Set(ref this._orientationGroupPanel, value);
			}
		}

		public VirtualizationCacheLengthUnit CacheUnit
		{
			get
			{
				return this._cacheUnit;
			}
			set
			{
				this.Set(ref this._cacheUnit, value);
			}
		}

		public VirtualizationCacheLength CacheLength
		{
			get
			{
				return this._cacheLength;
			}
			set
			{
				this.Set(ref this._cacheLength, value);
			}
		}

		public VirtualizationMode VirtualizationMode
		{
			get
			{
				return this._virtualizationMode;
			}
			set
			{
				this.Set(ref this._virtualizationMode, value);
			}
		}

		public WpfToolkit.Controls.SpacingMode SpacingMode
		{
			get
			{
				return this._spacingMode;
			}
			set
			{
				this.Set(ref this._spacingMode, value);
			}
		}

		public bool StretchItems
		{
			get
			{
				return this._stretchItems;
			}
			set
			{
				this.Set(ref this._stretchItems, value);
			}
		}

		/// <summary>
		/// Dependent flags are notified only when Set reports a real change.
		/// </summary>
		public System.Windows.Controls.ScrollUnit ScrollUnit
		{
			get
			{
				return this._scrollUnit;
			}
			set
			{
				if (this.Set(ref this._scrollUnit, value))
				{
					this.NotifyOfPropertyChange("IsScrollByPixel");
					this.NotifyOfPropertyChange("IsScrollByItem");
				}
			}
		}

		public bool IsScrollByPixel
		{
			get
			{
				return this.ScrollUnit == System.Windows.Controls.ScrollUnit.Pixel;
			}
		}

		public bool IsScrollByItem
		{
			get
			{
				return this.ScrollUnit == System.Windows.Controls.ScrollUnit.Item;
			}
		}

		public double ScrollLineDelta
		{
			get
			{
				return this._scrollLineDelta;
			}
			set
			{
				this.Set(ref this._scrollLineDelta, value);
			}
		}

		public double MouseWheelDelta
		{
			get
			{
				return this._mouseWheelDelta;
			}
			set
			{
				this.Set(ref this._mouseWheelDelta, value);
			}
		}

		public int ScrollLineDeltaItem
		{
			get
			{
				return this._scrollLineDeltaItem;
			}
			set
			{
				this.Set(ref this._scrollLineDeltaItem, value);
			}
		}

		public int MouseWheelDeltaItem
		{
			get
			{
				return this._mouseWheelDeltaItem;
			}
			set
			{
				this.Set(ref this._mouseWheelDeltaItem, value);
			}
		}

		public ScrollBarVisibility HorizontalScrollBarVisibility
		{
			get
			{
				return this._horizontalScrollBarVisibility;
			}
			set
			{
				this.Set(ref this._horizontalScrollBarVisibility, value);
			}
		}

		public ScrollBarVisibility VerticalScrollBarVisibility
		{
			get
			{
				return this._verticalScrollBarVisibility;
			}
			set
			{
				this.Set(ref this._verticalScrollBarVisibility, value);
			}
		}

		public Size ItemSize
		{
			get
			{
				return this._itemSize;
			}
			set
			{
				this.Set(ref this._itemSize, value);
			}
		}

		public bool SortIsDirty
		{
			get
			{
				return this._sortIsDirty;
			}
			set
			{
				Set(ref this._sortIsDirty, value);
			}
		}

		/// <summary>
		/// Names an ImageFile property; PropertyDisplayConverter reads that property from each
		/// image by reflection.
		/// </summary>
		public string SortContextProperty
		{
            get
			{
				return this._imageFileManager.SortContextProperty;
            }
		}
		#endregion
	}

	/// <summary>
	/// Expects the image first and the view model second. Returns UnsetValue if either is missing,
	/// and null when the sort property name matches no public property of ImageFile.
	/// </summary>
	public class PropertyDisplayConverter : IMultiValueConverter
	{
		public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			var imageFile = values[0] as ImageFile;
			ImagesPanelViewModel imagesPanelViewModel = values[1] as ImagesPanelViewModel;

			if (imageFile == null || imagesPanelViewModel == null)
			{
				return DependencyProperty.UnsetValue;
			}

			string contextProperty = imagesPanelViewModel.SortContextProperty;
			var type = typeof(ImageFile);
			var field = type.GetProperty(contextProperty);
			return field?.GetValue(imageFile);
		}

		public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}

	/// <summary>
	/// Two images count as the same when their FileName values are equal; it returns false if
	/// either is missing.
	/// </summary>
	public class FocusDisplayConverter : IMultiValueConverter
	{
		public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			var firstImageFile = values[0] as ImageFile;
			var secondImageFile = values[1] as ImageFile;
			if (firstImageFile == null || secondImageFile == null)
			{
				return false;
			}
			return firstImageFile.FileName == secondImageFile.FileName;
		}

		public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}

	/// <summary>
	/// Sorts in place with Move, so bound views receive move notifications instead of a full
	/// replacement.
	/// </summary>
	public class SortableObservableCollection<T> : ObservableCollection<T>
	{
		public SortableObservableCollection() : base()
		{
		}

		public SortableObservableCollection(List<T> list) : base(list)
		{
		}

		public SortableObservableCollection(IEnumerable<T> collection) : base(collection)
		{
		}

		/// <summary>
		/// Raises Reset without changing any item, which makes bound views re-read the whole
		/// collection.
		/// </summary>
		public void Reset()
		{
			Logger.LogDebug("Reset called");
			OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}

		public void Sort<TKey>(Func<T, TKey> keySelector, ListSortDirection direction)
		{
			switch (direction)
			{
				case ListSortDirection.Ascending:
				{
					ApplySort(Items.OrderBy(keySelector));
					break;
				}
				case ListSortDirection.Descending:
				{
					ApplySort(Items.OrderByDescending(keySelector));
					break;
				}
			}
		}

		/// <summary>
		/// Sorts ascending with the given comparer for the key.
		/// </summary>
		public void Sort<TKey>(Func<T, TKey> keySelector, IComparer<TKey> comparer)
		{
			ApplySort(Items.OrderBy(keySelector, comparer));
		}

		/// <summary>
		/// The sorted order is turned into a list first, because OrderBy reads Items lazily and
		/// Move changes Items. Each item then moves to its target index: [C,A,B] becomes [A,C,B]
		/// after moving A, then [A,B,C] after moving B. IndexOf finds equal items by their first
		/// occurrence.
		/// </summary>
		private void ApplySort(IEnumerable<T> sortedItems)
		{
			var sortedItemsList = sortedItems.ToList();

			foreach (var item in sortedItemsList)
			{
				Move(IndexOf(item), sortedItemsList.IndexOf(item));
			}
		}
	}
}

/*
 * Drives the image information window: it shows the selected image with a thumbnail strip, a
 * preview navigator, histograms and metadata, and it exposes the recipe adjustment controls. Image
 * selection comes in from the ImageFileManager and from project events and is passed to the
 * embedded ImageViewModel. ImageViewModel in turn calls back here to move the preview rectangle,
 * refresh the histograms and rewrite the white balance picks. Adjustment widgets are bound to
 * AdjustmentsEventGroup values. Each change comes back through HandleDataEvent, is written into
 * the working ConvertConfig, is pushed to ImageViewModel for reprocessing and is saved into the
 * current ProcessRecipe through OnUpdateRecipe. SetConvertConfig must run before adjustments or
 * SaveRecipe are used, because it creates the ConvertConfig and records both the recipe and the
 * baseline that Cancel restores.
 */
using Caliburn.Micro;
using InSight.Calibrations;
using InSight.Definitions;
using InSight.EventGroups;
using InSight.ImageFiles;
using InSight.Preview;
using InSight.Process;
using InSight.Project;
using InSight.UiAdjustmentTools;
using InSight.UiImagesPanel;
using InSight.UiMain.UiImageInfoView.CalibrationEditor;
using InSight.UiMain.UiImageView;
using InSight.UiSettings;
using InSight.UiSettings.DataObjectSettings;
using InSight.UiStatusBar;
using P1.ImageSdk;
using P1Infrastructure;
using P1Infrastructure.DataEvents;
using P1Infrastructure.DataObjects;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation;
using P1WindowsFoundation.Histogram;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using WindowsPoint = System.Windows.Point;

namespace InSight.UiMain.UiImageInfoView
{
  /// <summary>
  /// Implements IDataEventHandler so that the DataEventDispatcher created in SubscribeToEvents can
  /// deliver event group changes to HandleDataEvent.
  /// </summary>
  internal class ImageInfoViewModel : MainWindowContents, IDataEventHandler
  {
    /// <summary>
    /// One row of the image or camera info lists. A row with an empty Text and no Value is added as
    /// a blank spacer between groups of rows.
    /// </summary>
    public class MetaDataItem : PropertyChangedBase
    {
      public string Text { get; set; }
      public string Value { get; set; }

      public string Tooltip { get; set; }
    }

    /// <summary>
    /// The call order here matters. ImageViewModel must exist before its Menu is extended.
    /// InitAdjustmentSettings must create the levels view and the recipe section before
    /// SetConvertConfig or the histogram callbacks touch them. The histogram setup also needs the
    /// application resources to be loaded already.
    /// </summary>
    public ImageInfoViewModel(string title, Action <string, List<KeyList>> addLocalKeys, Action <string> removeLocalKeys,
                              ProjectManager projectManager, ProcessManager processManager, PreviewGenerator previewGenerator,
                              ImageFileManager imageFileManager, GeometricCalibrationManager calibrationManager,
                              Action onNoImages, Action selectNextImageForView, Action selectPreviousImageForView,
                              Action <ImageFile, bool> selectImageForViewing,
                              UiConfigurationEventGroup uiConfigurationEventGroup, AdjustmentsEventGroup adjustmentsEventGroup,
                              IPreviewKeyboardHandler keyboardHandler, IWindowManager windowManager,
                              ProcessRecipeManager processRecipeManager, ProgramOptions programOptions)
      : base(title, null, addLocalKeys, removeLocalKeys)
    {
      _previewGenerator = previewGenerator;
      _windowManager = windowManager;
      _projectManager = projectManager;
      _uiConfigurationEventGroup = uiConfigurationEventGroup;
      _adjustmentsEventGroup = adjustmentsEventGroup;

      _imageFileManager = imageFileManager;
      // The manager reports a new selection through PropertyChanged and changes to its collection
      // through ImagesChangedEvent; both paths end in the Image setter.
      _imageFileManager.PropertyChanged += ImageFileManagerOnPropertyChanged;
      _imageFileManager.ImagesChangedEvent += OnImagesChangedEvent;
      _onNoImages = onNoImages;

      // Clicks in the strip go to the selectImageForViewing callback rather than to this class.
      // The strip is laid out vertically, with thumbnails at a fixed width of 160 and vertical
      // scrolling disabled.
      ImagesPanelViewModel = new ImagesPanelViewModel(previewGenerator, imageFileManager, selectImageForViewing,
                                                      uiConfigurationEventGroup)
                             {OrientationGroupPanel = Orientation.Vertical,
                              Orientation = Orientation.Vertical,
                              VerticalScrollBarVisibility = ScrollBarVisibility.Disabled,
                              CanDeselectImage = false,
                              FixedThumbnailWidth = 160};
      ImagesPanelViewModel.PropertyChanged += ImagesPanelViewModelPropertyChanged;
      // The panel height follows the item height plus a fixed margin; for example, an ItemHeight
      // of 120 gives 150. ImagesPanelViewModelPropertyChanged repeats this calculation whenever
      // the item size changes.
      ImagesPanelHeight = ImagesPanelViewModel.ItemHeight + kFixMarginImagesPanel;

      ImageViewModel = new ImageViewModel(title, projectManager, processManager, uiConfigurationEventGroup,
                                          selectNextImageForView, selectPreviousImageForView, addLocalKeys, removeLocalKeys, programOptions, adjustmentsEventGroup);
      // ImageViewModel renders the image, and these callbacks bring its results back here.
      // Initialization and crop changes move the preview rectangle, histogram updates refresh the
      // main and levels histograms, and adding or removing picker points rewrites the white
      // balance points.
      ImageViewModel.OnImageInitialized += UpdatePreview;
      ImageViewModel.OnUpdatePreview += UpdatePreview;
      ImageViewModel.OnUpdateHistogram += UpdateHistogram;
      ImageViewModel.OnUpdateHistogramBundle += UpdateAutoHistogram;
      ImageViewModel.OnPickerPressed += UpdatePicker;
      ImageViewModel.OnPickerRemove += RemovePicker;

      // The menu is shared with the image view, so the entries added below appear after the image
      // view's own items.
      Menu = ImageViewModel.Menu;
      Menu.AddMenuSeparator();
      // ViewModel is set before the option entries are added. Each option's second argument names
      // a property of this class, such as ShowSidePanel, so renaming such a property also means
      // updating the string here.
      Menu.ViewModel = this;
      // The arrow keys step the selection through the image file manager rather than through
      // ImageViewModel.
      Menu.AddActionMenu("Go To Next",() => { _imageFileManager.SelectNext(); }, Key.Right, ModifierKeys.None);
      Menu.AddActionMenu("Go To Previous",() => { _imageFileManager.SelectPrevious(); }, Key.Left, ModifierKeys.None);
      Menu.AddMenuSeparator();
      Menu.AddOptionMenu("Show Image Information","ShowSidePanel", Key.I, ModifierKeys.Shift, "");
      Menu.AddOptionMenu("Show Thumbnails", "ShowThumbnails", Key.T, ModifierKeys.Shift , "");
      if (programOptions.EnableAdjustments)
      {
        Menu.AddActionMenu("Reset adjustments", SetToDefault, Key.R, ModifierKeys.Control);
      }

      if (programOptions.EnableAllAdjustments)
      {
        Menu.AddOptionMenu("Show Advanced Settings", "ShowAdvancedSettings", Key.A, ModifierKeys.None, "");
        Menu.AddOptionMenu("Show All Film Curves", "ShowAllFilmCurves", Key.None, ModifierKeys.None, "");
      }

      if (programOptions.EnableMetaDataDump)
      {
        Menu.AddMenuSeparator();
        Menu.AddActionMenu("Show All Meta Data...", DumpMetaData, Key.M, ModifierKeys.Shift);
      }

      // These feature switches are copied once, so changing ProgramOptions later has no effect on
      // this instance.
      IsHistogramContextMenuEnabled = programOptions.IsTestMode;
      EnableAdjustmentSection       = programOptions.EnableAdjustments;
      _enableMultipleRecipes        = programOptions.EnableSelectRecipes;

      // When the project ends up with no images, the metadata dump window is closed and control
      // goes back through _onNoImages.
      projectManager.ImagesChangedEvent += OnProjectImagesChangedEvent;

      _dumpMetaDataViewModel = new DumpMetaDataViewModel(keyboardHandler);

      if (programOptions.EnableMetaDataDumpAll)
      {
        _dumpMetaDataViewModel.ExcludedIfdList.Clear(); // Show all IFDs
      }
      else
      {
        // [IX-861]: Hide IFD "ixdevik" since we don't want to show the proprietary metadata.
        // The ixdevik IFD is always at root level. It seems like most Exif libraries try to
        // treat the IFD as standard Exif and to make matters worse the root level IFD changes Count
        // at runtime since it's the current position during write:
        // https://www.exiv2.org/tags.html
        _dumpMetaDataViewModel.ExcludedIfdList.Add("ixdevik");
      }

      // The editor is created once and reused each time OnOpenCalibrationsWindow shows it as a
      // dialog.
      _calibrationEditorWindowViewModel = new CalibrationEditorWindowViewModel(keyboardHandler, _windowManager,
                                                                               projectManager, calibrationManager);

      // InitAdjustmentSettings builds the widgets bound to the event groups; the profile,
      // calibration and file settings sections below only take flags and the recipe manager.
      InitAdjustmentSettings(programOptions);
      EnableProfileSection     = programOptions.EnableIccAndFilmCurves;
      EnableExternalCalibration = programOptions.EnableExternalCalibrations;
      FileSettingsControls = new ProcessFileSettingsViewModel(programOptions, uiConfigurationEventGroup, keyboardHandler, windowManager, processRecipeManager);

      // The histogram axes read the HistogramWidth and HistogramHeight resources, so the
      // application resources must already be loaded at this point.
      SetupHistogram();
      SubscribeToEvents();
      // Both lists are filled last. Filling them sets ColorProfileIndex and FilmCurveIndex, whose
      // setters write the selected file into the event groups.
      InitializeColorProfiles();
      InitializeFilmCurves();
    }

    /// <summary>
    /// Rebuilds ColorProfileList from the *.icm files in the color profile folder, with "None"
    /// fixed at index 0. It also rebuilds _colorProfileTitle2FileName so that a title shown in the
    /// list can be turned back into a file name. Any failure, including a missing folder, shows a
    /// popup, logs a warning and leaves the lists as far as they were filled.
    /// </summary>
    private void InitializeColorProfiles()
    {
      // Get the list of color profiles from the ColorProfileFolder
      try
      {
        _colorProfileTitle2FileName.Clear();
        var iccList = new DirectoryInfo(((IApplicationContext)Application.Current).ColorProfileFolder).GetFiles("*.icm").ToList();
        ColorProfileList.Clear();
        ColorProfileList.Add("None");
        foreach (var iccInfo in iccList)
        {
          var title = Path.GetFileNameWithoutExtension(iccInfo.Name);
          if (title.StartsWith(kIxdeVikColorProfileFilenamePrefix, StringComparison.Ordinal))
          {
            // Strips the vendor prefix and any separator after it. For example,
            // "IxdeVikIQ4150MP-SRGB" becomes "SRGB".
            title = title.Substring(kIxdeVikColorProfileFilenamePrefix.Length).TrimStart('-', ' ', '_');
          }

          // If two files reduce to the same title, Dictionary.Add throws. The catch below then
          // reports the whole read as failed, and the list stays partly filled.
          _colorProfileTitle2FileName.Add(title, iccInfo.Name);
          ColorProfileList.Add(title);
        }

        // This resets the selection to "None". The setter only acts when the index actually
        // changes, so on a re-read where the index is already 0, nothing is written to the event
        // group.
        ColorProfileIndex = 0;
      }
      catch (Exception e)
      {
        PopupMessage.Show(MessageNumber.NoMessageNumber, "Color Profiles", "Unable to read color profiles", null, true);
        Logger.LogWarning("Unable to read color profiles: " + e.Message);
      }
    }

    /// <summary>
    /// Brings the combo box in line with the profile now stored in the event group; HandleDataEvent
    /// calls this after applying a profile. An empty value selects "None". Otherwise the stored
    /// value is reduced to its file name and mapped to a title. An unknown title is appended so
    /// that it can be shown, and a known one is selected by its index.
    /// </summary>
    private void UpdateColorProfileList()
    {
      var iccFile = _adjustmentsEventGroup.ColorProfileFile.Data;
      if (string.IsNullOrEmpty(iccFile))
      {
        ColorProfileIndex = 0;
        return;
      }

      // Strip the folder from the file
      if (!string.IsNullOrEmpty(Path.GetDirectoryName(iccFile)))
      {
        iccFile = Path.GetFileName(iccFile);
      }

      var iccTitle = ColorProfileFileName2Title(iccFile);
      if (!ColorProfileList.Contains(iccTitle))
      {
        ColorProfileList.Add(iccTitle);
      }
      else
      {
        // The index assigned here equals the one the setter just stored, so Set returns false.
        // That breaks the chain of setter, event group, HandleDataEvent and this method, which
        // would otherwise loop.
        ColorProfileIndex = ColorProfileList.IndexOf(iccTitle);
      }
    }

    /// <summary>
    /// Writes the selected profile's file name into the event group, and HandleDataEvent then turns
    /// it into a full path in the ConvertConfig. The title is read from ColorProfileList at
    /// _colorProfileIndex, so the field must already hold the new selection, as it does when this
    /// is called from the ColorProfileIndex setter. A file missing from the folder leaves the event
    /// group unchanged and posts a status bar message.
    /// </summary>
    private void SetColorProfile(string colorProfileName)
    {
      // Empty file name in _convertConfig.IccProfileFileName means "no color profile", i.e. sRGB
      if (string.IsNullOrEmpty(colorProfileName))
      {
        _adjustmentsEventGroup.ColorProfileFile.Data = "";
        return;
      }

      // Guards the list lookup: an index past the end of the list does nothing.
      if (_colorProfileIndex < ColorProfileList.Count())
      {
        var title = ColorProfileList[_colorProfileIndex];
        var fileName = ColorProfileTitle2FileName(title);
        var path = Path.Combine(((IApplicationContext)Application.Current).ColorProfileFolder, fileName);
        if (File.Exists(path))
        {
          _adjustmentsEventGroup.ColorProfileFile.Data = fileName;
        }
        else
        {
          var statusMessage = Strings.Lookup("Generic", "Unable to find color profile") + ": " + fileName;
          StatusBar.Status(statusMessage, 10);
          Logger.LogDebug(statusMessage);
        }
      }
    }

    /// <summary>
    /// Returns the title itself when it has no mapping, for example a name that
    /// UpdateColorProfileList appended without reading it from the folder.
    /// </summary>
    private string ColorProfileTitle2FileName(string title)
    {
      string val;
      var found = _colorProfileTitle2FileName.TryGetValue(title, out val);
      return found ? val : title;
    }

    /// <summary>
    /// Reverse lookup by value, done as a linear scan of the map; a file name that isn't in the map
    /// is returned unchanged and used as its own title.
    /// </summary>
    private string ColorProfileFileName2Title(string fileName)
    {
      if (_colorProfileTitle2FileName.ContainsValue(fileName))
      {
        return _colorProfileTitle2FileName.FirstOrDefault(x => x.Value == fileName).Key;
      }
      return fileName;
    }

    /// <summary>
    /// Maps a film curve title back to its file name through _iccProfileTitle2FileName and returns
    /// the title itself when there is no mapping.
    /// </summary>
    private string IccProfileTitle2FileName(string title)
    {
      string val;
      var found = _iccProfileTitle2FileName.TryGetValue(title, out val);
      return found ? val : title;
    }

    /// <summary>
    /// Reverse lookup over the film curve map; an unknown file name is returned unchanged and used
    /// as its own title.
    /// </summary>
    private string IccProfileFileName2Title(string fileName)
    {
      if (_iccProfileTitle2FileName.ContainsValue(fileName))
      {
        return _iccProfileTitle2FileName.FirstOrDefault(x => x.Value == fileName).Key;
      }
      return fileName;
    }

    /// <summary>
    /// Rebuilds FilmCurveList from the *.fcrv files and reselects the current curve. It runs at
    /// construction and again whenever ShowAllFilmCurves changes, because the filter below depends
    /// on that flag. The current curve's title is looked up before the map is cleared, so it uses
    /// the map from the previous read.
    /// </summary>
    private void InitializeFilmCurves()
    {
      // Get the current film curve file name from adjustmentsEventGroup
      var profileName = _adjustmentsEventGroup.FilmCurveFile.Data;
      // Convert the file name to title
      var iccProfileTitle = IccProfileFileName2Title(profileName);
      // Flag if we should show IQ profiles (for raw files)
      var showAllProfiles = _uiConfigurationEventGroup.ShowAllFilmCurves.Data;
      
      // Try reading the list of film curves from the FilmCurveFolder.
      // If that works, convert the file names into titles, remove the blacklisted ones, and
      // set the combobox index to the current film curve title
      try
      {
        _iccProfileTitle2FileName.Clear();
        var iccList = new DirectoryInfo(((IApplicationContext)Application.Current).FilmCurveFolder).GetFiles("*.fcrv").ToList();
        FilmCurveList.Clear();
        FilmCurveList.Add("None");
        foreach (var iccInfo in iccList)
        {
          var title = Path.GetFileNameWithoutExtension(iccInfo.Name);
          if (title.StartsWith(kIxdeVikFilmCurveFilenamePrefix, StringComparison.Ordinal))
          {
            // Strips the prefix and any separators after it; for example, "IxdeVik_Linear" becomes
            // "Linear".
            title = title.Substring(kIxdeVikFilmCurveFilenamePrefix.Length).TrimStart('-', ' ', '_');
          }

          // Every file is mapped, including the ones hidden below, so a hidden curve named in a
          // recipe still resolves to its file.
          _iccProfileTitle2FileName.Add(title, iccInfo.Name);

          // Blacklist title that starts with "IQ" (These are RAW only)
          // Exception: If the title is equal to the current film curve title, that's ok
          if (!showAllProfiles && title.StartsWith("IQ") && title != iccProfileTitle)
          {
            continue;
          }

          FilmCurveList.Add(title);
        }

        // A current title that isn't in the list gives -1, which Math.Max turns into 0, the "None"
        // entry.
        var profileIndex = FilmCurveList.IndexOf(iccProfileTitle);
        _filmCurveIndex = -1; // Force update in FilmCurveIndex setter
        FilmCurveIndex = Math.Max(0, profileIndex);
      }
      catch (Exception e)
      {
        PopupMessage.Show(MessageNumber.NoMessageNumber, "Film Curves", "Unable to read film curves", null, true);
        Logger.LogWarning("Unable to read film curves: " + e.Message);
      }
    }

    /// <summary>
    /// Film curve counterpart of UpdateColorProfileList, run after HandleDataEvent applies a new
    /// curve. An empty value selects "None". Otherwise the file name's title is appended if it is
    /// unknown, or selected if it is already listed.
    /// </summary>
    private void UpdateFilmCurveList()
    {
      var iccFile = _adjustmentsEventGroup.FilmCurveFile.Data ;
      if (string.IsNullOrEmpty(iccFile))
      {
        FilmCurveIndex = 0;
        return;
      }

      // Strip the folder from the file
      if (!string.IsNullOrEmpty(Path.GetDirectoryName(iccFile)))
      {
        iccFile = Path.GetFileName(iccFile);
      }

      var iccTitle = IccProfileFileName2Title(iccFile);
      if (!FilmCurveList.Contains(iccTitle))
      {
        FilmCurveList.Add(iccTitle);
      }
      else
      {
        FilmCurveIndex = FilmCurveList.IndexOf(iccTitle);
      }
    }

    /// <summary>
    /// A non-empty argument only signals that a curve is wanted. The file written is the one mapped
    /// from FilmCurveList at _filmCurveIndex, which the FilmCurveIndex setter has already updated.
    /// A file missing from the folder leaves the event group as it was and posts a status message.
    /// </summary>
    private void SetFilmCurve(string filmCurveName)
    {
      // Empty file name in _convertConfig.FilmCurveFileName means "no film curve"
      if (string.IsNullOrEmpty(filmCurveName))
      {
        _adjustmentsEventGroup.FilmCurveFile.Data = "";
        return;
      }

      if (_filmCurveIndex < FilmCurveList.Count())
      {
        var title = FilmCurveList[_filmCurveIndex];
        var fileName = IccProfileTitle2FileName(title);
        var path = Path.Combine(((IApplicationContext)Application.Current).FilmCurveFolder, fileName);
        if (File.Exists(path))
        {
          _adjustmentsEventGroup.FilmCurveFile.Data = fileName;
        }
        else
        {
          var statusMessage = Strings.Lookup("Generic", "Unable to find film curve") + ": " + fileName;
          StatusBar.Status(statusMessage, 10);
          Logger.LogDebug(statusMessage);
        }
      }
    }

    /// <summary>
    /// Acts only when the project is gone or has no images. The metadata dump window is closed
    /// without awaiting, and the no-images callback runs only while this window is visible.
    /// </summary>
    private void OnProjectImagesChangedEvent(ProjectData project)
    {
      if (project == null || project.GetImagesCount() == 0)
      {
        _dumpMetaDataViewModel.TryCloseAsync();
        Image = null;
        if (IsVisible)
        {
          _onNoImages?.Invoke();
        }
      }
    }

    /// <summary>
    /// Follows the manager's selection. The "ImageFile" notification refreshes the quality display
    /// only when it concerns the image shown here, matched by file name.
    /// </summary>
    private void ImageFileManagerOnPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      switch (e.PropertyName)
      {
        case nameof(ImageFileManager.CurrentSelectedImage):
          Image = _imageFileManager.CurrentSelectedImage;
          break;
        case "ImageFile":
          if ((_imageFileManager.CurrentSelectedImage != null) && (_imageFileManager.CurrentSelectedImage.FileName == Image.FileName))
          {
            ImageViewModel.UpdateQuality(Image.Quality);
          }
          break;
      }
    }

    /// <summary>
    /// When the shown image is no longer in the manager's collection, this switches to the
    /// manager's current selection. The Image setter ignores null, so with no selection the old
    /// image stays.
    /// </summary>
    void OnImagesChangedEvent()
    {
      if (_imageFileManager.Images.Contains(_image) == false)
      {
        Image = _imageFileManager.CurrentSelectedImage;
      }
    }
    /// <summary>
    /// Keeps the panel height in step with changes to the thumbnail size, using the same margin as
    /// the constructor.
    /// </summary>
    private void ImagesPanelViewModelPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      switch (e.PropertyName)
      {
        case nameof(ImagesPanelViewModel.ItemSize):
        case nameof(ImagesPanelViewModel.ItemHeight):
          ImagesPanelHeight = ImagesPanelViewModel.ItemHeight + kFixMarginImagesPanel;
          break;
      }
    }

    /// <summary>
    /// Setting IsVisible on ImageViewModel starts its timers, the config is refreshed, and images
    /// queued for adding are held back while this window is open.
    /// </summary>
    protected override void OnVisible()
    {
      ImageViewModel.IsVisible = true; // To start timers for WB and image-due-for-update
      ImageViewModel.UpdateConvertConfig();
      _imageFileManager.PauseAddingImages();
    }

    protected override void OnInvisible()
    {
      // This also stops the timers for WB and image-due-for-update
      ImageViewModel.IsVisible = false;

      //Recipe file will be stored before the meta data dump is destroyed, 
      //in case the original convert settings is needed (UT-1333)
      SaveRecipe();

      // Update cached RAW-images in case additional images have been added while the window was visible
      _imageFileManager.ResumeAddingImages();
      // This call isn't awaited, so the flush goes on after the window has been hidden.
      _imageFileManager.FlushQueuedImagesAsync();
    }

    /// <summary>
    /// Points the dump window at the current raw file. If that window is already open it is brought
    /// to the front; otherwise it is opened, so only one dump window is shown at a time. A current
    /// Image is required.
    /// </summary>
    private void DumpMetaData()
    {
      _dumpMetaDataViewModel.FileName = Image.ImageData.AbsoluteRawPath;

      if (_dumpMetaDataViewModel.IsActive)
      {
        _dumpMetaDataViewModel.BringToFront();
      }
      else
      {
        _windowManager.ShowWindowAsync(_dumpMetaDataViewModel);
      }
    }

    /// <summary>
    /// Serializes the working ConvertConfig into the recipe and hands the recipe to OnUpdateRecipe.
    /// SetConvertConfig must have run first, because it sets both _processRecipe and
    /// _convertConfig. When an external calibration is in use, compensation is switched off in the
    /// working config before serializing, so the saved recipe doesn't carry both.
    /// </summary>
    private void SaveRecipe()
    {
      if (_processRecipe.UseExternalCalibration)
      {
        _convertConfig.GeometricCorrectionCompensationEnabled = false;
      }

      _processRecipe.ConvertConfigSerialized = _convertConfig.Serialize();
      OnUpdateRecipe?.Invoke(_processRecipe); // this eventhandler is processManager.UpdateRecipe which will do the actual save.
    }

    /// <summary>
    /// Builds the recipe adjustment panel: one section, groups added in order, then settings added
    /// to each group. Each setting wraps an event group value. Editing a widget changes the event
    /// group and so reaches HandleDataEvent, and SetConvertConfig writing the event group updates
    /// the widget. IsAdvancedSetting marks the groups and settings that follow the
    /// ShowAdvancedSettings switch applied at the end.
    /// </summary>
    private void InitAdjustmentSettings(ProgramOptions programOptions)
    {
      AdjustmentControls = new SettingsViewModel("");
      _recipeSections = new SettingsSectionViewModel("Recipe Adjustments", _uiConfigurationEventGroup.IsAdjustmentsExpanded);
      AdjustmentControls.AddSection(_recipeSections);

      // Add hidden group that keeps the top most reset button at top of the section.
      var multiColumnHeader = new SettingsGroupViewModel("")
                              {IsAdvancedSetting = false};
      _recipeSections.AddGroup(multiColumnHeader);

      // This second untitled group never receives a setting; it only sits between the reset header
      // and the Exposure group.
      var hiddenGroup = new SettingsGroupViewModel("")
                              {IsAdvancedSetting = false};
      _recipeSections.AddGroup(hiddenGroup);
            
      // Exposure
      var exposureGroup = new SettingsGroupViewModel("Exposure") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(exposureGroup);

      // Dynamic Range
      var dynamicRangeGroup = new SettingsGroupViewModel("Dynamic Range") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(dynamicRangeGroup);

      // Noise Reduction
      var noiseReductionGroup = new SettingsGroupViewModel("Noise Reduction") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(noiseReductionGroup);

      // Sharpening And Clarity
      var sharpeningAndClarityGroup = new SettingsGroupViewModel("Sharpening & Clarity") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(sharpeningAndClarityGroup);

      // Correction 
      var correctionGroup = new SettingsGroupViewModel("Correction") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(correctionGroup);

      // Levels
      var levelsGroup = new SettingsGroupViewModel("Levels") {IsAdvancedSetting = false};
      _recipeSections.AddGroup(levelsGroup);

      // Scale & Rotation
      var scaleAndRotationGroup = new SettingsGroupViewModel("Scale & Rotation") {IsAdvancedSetting = true};
      _recipeSections.AddGroup(scaleAndRotationGroup);

      // Miscellaneous
      var miscellaneousGroup = new SettingsGroupViewModel("Miscellaneous") {IsAdvancedSetting = true};
      _recipeSections.AddGroup(miscellaneousGroup);

      // Advanced
      var advancedGroup = new SettingsGroupViewModel("Advanced") {IsAdvancedSetting = true};
      _recipeSections.AddGroup(advancedGroup);


      // Reset changes
      multiColumnHeader.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Reset Changes",_adjustmentsEventGroup.CancelEvent))
                             {ShowButton = true, ButtonContent = "Reset", Description = "Roll back all changes to the recipe", IsAdvancedSetting = false});
      // Auto exposure is offered only in test mode, but its value is loaded from the config and
      // saved back in every mode.
      if (programOptions.IsTestMode)
      {
        exposureGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Auto Exposure", _adjustmentsEventGroup.AutoExposure))
                                 {IsAdvancedSetting = false});
      }
      // Every float slider in this panel steps by 0.1; the Scale slider below uses the same step
      // as a double.
      exposureGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Exposure", _adjustmentsEventGroup.Exposure) {StepValue = 0.1f}) 
                               {ShowSlider = true, Description = "Exposure", IsAdvancedSetting = false});
      exposureGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Brightness", _adjustmentsEventGroup.Brightness) {StepValue = 0.1f}) 
                               {ShowSlider = true, IsAdvancedSetting = false});
      exposureGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Contrast", _adjustmentsEventGroup.Contrast) {StepValue = 0.1f}) 
                               {ShowSlider = true, IsAdvancedSetting = false});
      exposureGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Saturation", _adjustmentsEventGroup.Saturation) {StepValue = 0.1f}) 
                               {ShowSlider = true, IsAdvancedSetting = true});
      exposureGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Gain", _adjustmentsEventGroup.Gain) {StepValue = 0.1f}) 
                               {ShowSlider = true, IsAdvancedSetting = true});


      // The white balance controls exist only when EnableWhiteBalance is set. Resetting the picker
      // setting to its default calls RestoreWhiteBalance, which clears the picked points and the
      // gain.
      if (programOptions.EnableWhiteBalance)
      {
        // White Balance
        var whiteBalance = new SettingsBoolViewModel(new BoolDataObject("Pick White Balance", _adjustmentsEventGroup.WhiteBalancePicker))
                                        {ShowButton  = true, ButtonContent = "Pick", Description = "White Balance Picker", IsAdvancedSetting = false};
        whiteBalance.SetToDefault += RestoreWhiteBalance;
        exposureGroup.AddSetting(whiteBalance);

        var whiteBalanceModes = new Dictionary<WhiteBalanceMode, string>
                                {
                                  {WhiteBalanceMode.Picked, "Picked"},
                                  {WhiteBalanceMode.AsShot, "As Shot"},
                                  {WhiteBalanceMode.Auto, "Auto"},
                                  {WhiteBalanceMode.Daylight, "Daylight"},
                                  {WhiteBalanceMode.Flash, "Flash"},
                                  {WhiteBalanceMode.Fluorescent, "Fluorescent"},
                                  {WhiteBalanceMode.Tungsten, "Tungsten"},
                                };

        // Any WhiteBalanceMode value without a label above gets its enum name, so every mode can
        // appear in the drop-down. TryAdd leaves the labelled entries unchanged.
        foreach (var m in Enum.GetValues(typeof(WhiteBalanceMode)).Cast<WhiteBalanceMode>())
        {
          whiteBalanceModes.TryAdd(m, m.ToString());
        }

        exposureGroup.AddSetting(new SettingsDropDownViewModel(new EnumListDataObject<WhiteBalanceMode>("White Balance Mode", _adjustmentsEventGroup.WhiteBalanceMode, whiteBalanceModes))
                                 {IsAdvancedSetting = false});
      }

      // Aerial Dehazing
      dynamicRangeGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Aerial Dehazing", _adjustmentsEventGroup.AerialDehazing) {StepValue = 0.1f}) 
                                   {ShowSlider = true, IsAdvancedSetting = false});
      dynamicRangeGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Highlight Recovery", _adjustmentsEventGroup.HighlightRecovery) {StepValue = 0.1f}) 
                                   {ShowSlider = true, Description = "Highlight Recovery", IsAdvancedSetting = false});
      dynamicRangeGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Shadow Recovery", _adjustmentsEventGroup.ShadowRecovery) {StepValue = 0.1f}) 
                                   {ShowSlider = true, Description = "Shadow Recovery", IsAdvancedSetting = false});
 
      // Correction
      //
      // WARNING: Do NOT change enabled state of GeometricCalibrationEnabled setting in the GUI.
      // A recurring "wishlist item" is to allow that in "Process many recipes..." but the checkbox
      // does NOT persist in the recipe, since it will (hopefully) almost always ON
      //
      // The "Compensation" following a change in RuntimeConfig.json to ScaleTemperatureAndPressure
      // or ScaleTemperature but not if ScaleOff
      //
      correctionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Light Falloff Correction", _adjustmentsEventGroup.LightFalloffCorrectionEnabled))
                                 {IsAdvancedSetting = true});
      correctionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Chromatic Aberration Correction", _adjustmentsEventGroup.ChromaticAberration))
                                 {IsAdvancedSetting = true});
      correctionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Geometric Correction", _adjustmentsEventGroup.GeometricCalibrationEnabled))
                                 {IsAdvancedSetting = false, ToolTip = "If present in IIQ file"});
      correctionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Geometric Correction Compensation", _adjustmentsEventGroup.GeometricCalibrationCompensationEnabled))
                                 {IsAdvancedSetting = false, ToolTip = "Temperature and pressure"});

      // Sharpening & Clarity
      sharpeningAndClarityGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Sharpening", _adjustmentsEventGroup.Sharpening)) {IsAdvancedSetting = false});
      sharpeningAndClarityGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Sharpening Amount", _adjustmentsEventGroup.SharpeningAmount)
                                           {StepValue = 0.1f}) {ShowSlider = true, IsAdvancedSetting = false});
      sharpeningAndClarityGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Sharpening Radius", _adjustmentsEventGroup.SharpeningRadius) {StepValue = 0.1f}) 
                                           {ShowSlider = true, IsAdvancedSetting = false});
      sharpeningAndClarityGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Sharpening Threshold", _adjustmentsEventGroup.SharpeningThreshold) {StepValue = 0.1f}) 
                                           {ShowSlider = true, IsAdvancedSetting = false});
      sharpeningAndClarityGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Clarity Factor", _adjustmentsEventGroup.ClarityFactor) {StepValue = 0.1f}) 
                                           {ShowSlider = true, IsAdvancedSetting = true});
      // The clarity method and factor both feed a single ConvertConfig call; see the
      // ClarityChangedEvent case.
      sharpeningAndClarityGroup.AddSetting(new SettingsDropDownViewModel(new EnumListDataObject<ClarityMethod>("Clarity Method", _adjustmentsEventGroup.ClarityMethod))
                                           {IsAdvancedSetting = true});

      // Noise Reduction
      noiseReductionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Color Anti Aliasing", _adjustmentsEventGroup.ColorAntiAliasingEnabled))
                                     {IsAdvancedSetting = true});
      noiseReductionGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Color Noise Reduction", _adjustmentsEventGroup.ColorNoiseReduction) {StepValue = 0.1f}) 
                                     {ShowSlider = true, IsAdvancedSetting = true});
      noiseReductionGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Halo Suppression Amount", _adjustmentsEventGroup.HaloSuppressionAmount) {StepValue = 0.1f}) 
                                     {ShowSlider = true, IsAdvancedSetting = true});
      noiseReductionGroup.AddSetting(new SettingsNumericViewModel<float>(new NumericDataObject<float>("Luminance Noise Reduction", _adjustmentsEventGroup.LuminanceNoiseReduction) {StepValue = 0.1f}) 
                                     {ShowSlider = true, IsAdvancedSetting = true});
      noiseReductionGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Noise Reduction Single Pixel", _adjustmentsEventGroup.NoiseReductionSinglePixel))
                                     {IsAdvancedSetting = true});

      // Advanced
      advancedGroup.AddSetting(new SettingsBoolViewModel(new BoolDataObject("Enable Linear Path", _adjustmentsEventGroup.EnableLinearPath)) {IsAdvancedSetting = true});
      advancedGroup.AddSetting(new SettingsDropDownViewModel(new EnumListDataObject<LinearPathType>("Linear Path Type", _adjustmentsEventGroup.LinearPathType)) 
                               {IsAdvancedSetting = true});

      // Levels
      _levelsViewModel = new LevelsViewModel(_adjustmentsEventGroup);
      // The levels view is kept in a field because SetConvertConfig and UpdateAutoHistogram update
      // it directly.
      levelsGroup.AddSetting(_levelsViewModel);

      // Scale and rotate
      scaleAndRotationGroup.AddSetting(new SettingsNumericViewModel<double>(new NumericDataObject<double>("Scale", _adjustmentsEventGroup.Scale) {StepValue = 0.1}) 
                                       {ShowSlider = true, IsAdvancedSetting = true});
      // Gives each orientation its label; only AsShot is looked up in the localized strings, and
      // the others are degree strings.
      var orientation = new Dictionary<OrientationMode, string> {{OrientationMode.AsShot, Strings.Lookup("Generic", "As shot")},
                                                                 {OrientationMode.None, "0°"},
                                                                 {OrientationMode.Rotate90CW, "90°"},
                                                                 {OrientationMode.Rotate180, "180°"},
                                                                 {OrientationMode.Rotate270CW, "270°"},};
      scaleAndRotationGroup.AddSetting(new SettingsDropDownViewModel(new EnumListDataObject<OrientationMode>("Orientation", _adjustmentsEventGroup.Orientation, orientation)) {IsAdvancedSetting = true});

      // Applies the stored advanced switch now. Later changes arrive through the
      // ShowAdvancedSettings setter.
      AdjustmentControls.ShowAdvancedSettings = ShowAdvancedSettings;
    }

    /// <summary>
    /// Builds the histogram with five grid positions per axis, at 0, 1/4, 1/2, 3/4 and the full
    /// size taken from the HistogramWidth and HistogramHeight resources. For example, a width of
    /// 200 gives 0, 50, 100, 150 and 200. A missing resource throws from FindResource and is only
    /// logged, leaving that axis list empty. A resource that isn't a double also leaves the list
    /// empty, without a log.
    /// </summary>
    private void SetupHistogram()
    {
      var xAxisList = new List<double>();
      try
      {
        var val = Application.Current.FindResource("HistogramWidth");
        if (val is double width)
        {
          xAxisList.Add(0);
          xAxisList.Add(width / 4);
          xAxisList.Add(width / 2);
          xAxisList.Add(width / 4 * 3);
          xAxisList.Add(width);
        }
      }
      catch (Exception ex)
      {
        Logger.LogWarning(ex,"Cannot find resource HistogramWidth");
      }

      var yAxisList = new List<double>();
      try
      {
        var val = Application.Current.FindResource("HistogramHeight");
        if (val is double height)
        {
          yAxisList.Add(0);
          yAxisList.Add(height / 4);
          yAxisList.Add(height / 2);
          yAxisList.Add(height / 4 * 3);
          yAxisList.Add(height);
        }
      }
      catch (Exception ex)
      {
        Logger.LogWarning(ex, "Cannot find resource HistogramHeight");
      }

      HistogramViewModel = new HistogramViewModel(xAxisList, yAxisList);

      HistogramViewModel.HasBorder =  true;
    }

    /// <summary>
    /// ImageViewModel calls this with new histogram data, and the NormalizeHistogram case calls it
    /// with the stored copy. The data is stored before the channel check so that a later normalize
    /// toggle can redraw it. Channels 0, 1 and 2 are red, green and blue. The RGB view is drawn
    /// whenever all three channels exist; the luma and per-channel outlines are drawn only while
    /// NormalizeHistogram is on.
    /// </summary>
    private void UpdateHistogram(Histogram rawHistogramData)
    {
      if (rawHistogramData == null) return;

      _latestDisplayedHistogram = rawHistogramData;

      var red = rawHistogramData.GetDataChannel(0);
      var green = rawHistogramData.GetDataChannel(1);
      var blue = rawHistogramData.GetDataChannel(2);
      // Null are (hopefully) initialization checks. Please DO NOT REMOVE.
      if (red == null || green == null || blue == null) return;

      HistogramViewModel.Update(red, green, blue); // Rgb

      // Update RGB outlines
      if (_uiConfigurationEventGroup.NormalizeHistogram.Data)
      {
        HistogramViewModel.UpdateLuma(red, green, blue);
        HistogramViewModel.UpdateRed(red);
        HistogramViewModel.UpdateGreen(green);
        HistogramViewModel.UpdateBlue(blue);
      }
    }

    /// <summary>
    /// Feeds the levels panel. It prefers the BeforeLevels stage from the bundle and falls back to
    /// the last histogram shown in the main view when the bundle is null or lacks that stage. The
    /// same three channels go to the four levels histogram views and are stored both as the current
    /// and as the auto histograms.
    /// </summary>
    private void UpdateAutoHistogram(HistogramBundle histogramBundle)
    {
      Histogram? autoHistogram = null;
      if (histogramBundle != null)
      {
        histogramBundle.TryGetHistogram(HistogramStage.BeforeLevels, out autoHistogram);
      }
      autoHistogram ??= _latestDisplayedHistogram;
      if (autoHistogram == null) return;

      var red   = autoHistogram.GetDataChannel(0);
      var green = autoHistogram.GetDataChannel(1);
      var blue  = autoHistogram.GetDataChannel(2);
      if (red == null || green == null || blue == null) return;

      _levelsViewModel.RgbLevelsHistogram.HistogramView.Update(red, green, blue);
      _levelsViewModel.RedLevelsHistogram.HistogramView.UpdateRed(red);
      _levelsViewModel.GreenLevelsHistogram.HistogramView.UpdateGreen(green);
      _levelsViewModel.BlueLevelsHistogram.HistogramView.UpdateBlue(blue);

      _levelsViewModel.RedHistogram   = red;
      _levelsViewModel.GreenHistogram = green;
      _levelsViewModel.BlueHistogram  = blue;

      _levelsViewModel.AutoRedHistogram   = red;
      _levelsViewModel.AutoGreenHistogram = green;
      _levelsViewModel.AutoBlueHistogram  = blue;
    }

    /// <summary>
    /// Places the navigator rectangle over the thumbnail. The crop, in image pixels, is scaled to
    /// fractions of the image and then to the preview size. For example, with an image 4000 wide, a
    /// preview 320 wide, and a crop at X 1000 with width 2000, the rectangle starts at 80 and is
    /// 160 wide. ShowPreview is true only when the rounded rectangle is smaller than the preview in
    /// width or in height, that is, when the crop doesn't cover the whole image.
    /// </summary>
    public void UpdatePreview()
    {
      if (Preview == null) return;

      var crop = ImageViewModel.Crop;
      var x    = crop.X / (double) ImageWidth;
      var y    = crop.Y / (double) ImageHeight;
      var w    = crop.Width / (double) ImageWidth;
      var h    = crop.Height / (double) ImageHeight;

      // A negative crop origin is clamped to 0 before scaling.
      PreviewX = Math.Max(0, x) * ActualWidthPreview;
      PreviewY = Math.Max(0, y) * ActualHeightPreview;
      PreviewWidth = w * ActualWidthPreview;
      PreviewHeight = h * ActualHeightPreview;
      ShowPreview = Math.Round(PreviewWidth, 0) < Math.Round(ActualWidthPreview, 0) || Math.Round(PreviewHeight, 0) < Math.Round(ActualHeightPreview, 0);

      // The properties ending in 1 keep the outer rectangle, while the plain ones are inset by 1
      // on each side. For example, X 80 with width 160 becomes X 81 with width 158, which gives
      // two rectangles one pixel apart.
      PreviewX1 = PreviewX;
      PreviewY1 = PreviewY;
      PreviewWidth1 = PreviewWidth;
      PreviewHeight1 = PreviewHeight;
      PreviewX += 1d;
      PreviewY += 1d;
      PreviewWidth -= 2d;
      PreviewHeight -= 2d;
      // These are plain auto properties, so each change has to be announced explicitly here.
      NotifyOfPropertyChange(() => PreviewX);
      NotifyOfPropertyChange(() => PreviewY);
      NotifyOfPropertyChange(() => PreviewWidth);
      NotifyOfPropertyChange(() => PreviewHeight);
      NotifyOfPropertyChange(() => PreviewX1);
      NotifyOfPropertyChange(() => PreviewY1);
      NotifyOfPropertyChange(() => PreviewWidth1);
      NotifyOfPropertyChange(() => PreviewHeight1);
      NotifyOfPropertyChange(() => ShowPreview);
    }

    /// <summary>
    /// Fits the thumbnail into the PreviewMaxWidth or PreviewMaxHeight resource while keeping its
    /// aspect ratio; which one is used depends on which side is longer. For example, a 640 by 480
    /// thumbnail with a maximum width of 320 becomes 320 by 240. A square thumbnail takes the
    /// height branch. If the resource isn't a double, the previous sizes stay, which are 320 by 240
    /// at first.
    /// </summary>
    private void GetPreviewImageFormat()
    {
      IsPreviewAvailable = Preview != null;
      if (Preview == null) return;

      if (Preview.Width > Preview.Height) // The preview image is wider
      {
        var foundResource = Application.Current.FindResource("PreviewMaxWidth");
        if(foundResource is double maxWidth)
        {
          ActualWidthPreview = maxWidth;
          ActualHeightPreview = Preview.Height / (Preview.Width / maxWidth);
        }
      }
      else // The preview image is higher
      {
        var foundResource = Application.Current.FindResource("PreviewMaxHeight");
        if (foundResource is double maxHeight)
        {
          ActualWidthPreview = Preview.Width / (Preview.Height / maxHeight);
          ActualHeightPreview = maxHeight;
        }
      }
    }

    /// <summary>
    /// Refills both info lists from the image's metadata; both lists are cleared first, so rows
    /// never pile up across images. An exception inside keeps the rows already added and appends
    /// one "Metadata is not available" row. With no image, nothing happens and the previous rows
    /// stay.
    /// </summary>
    public void GetMetadata()
    {
      if (Image == null) return;

      ImageMetadataItems.Clear();
      CameraMetadataItems.Clear();

      try
      {
        var meta = Image.ImageData.MetaData;

        // A null metadata object leaves both lists empty. An ISO of 0 is treated as unknown and
        // shown as N/A.
        if(meta != null)
        {
          // Image Meta Data
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "ISO"), Value = $"{(meta.Iso != 0 ? $"{meta.Iso}" : "N/A")}"});

          var shutter = "N/A";
          // The stored value becomes a denominator by raising 2 to its power, truncating, and
          // rounding up to the next multiple of 10. A value of 7 gives 128, shown as "1/130 s",
          // and 10 gives 1024, shown as "1/1030 s". A NaN value shows "N/A".
          if (!double.IsNaN(meta.ShutterSpeed))
          {
            int s = (int)Math.Pow(2, meta.ShutterSpeed);
            s = s % 10 == 0 ? s : s + (10 - s % 10);
            shutter = $"1/{s:F0} s";
          }
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Shutter Speed"), Value = $"{shutter}"});

          // The aperture is shown with one decimal, as in f/5.6, while the exposure bias uses
          // default number formatting.
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Aperture"), Value = $"{(!double.IsNaN(meta.Aperture) ? $"f/{meta.Aperture:0.0}" : "-")}"});
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Exposure Bias"), Value = $"{meta.ExposureBias}"});
          ImageMetadataItems.Add(new MetaDataItem() { Text = "" });
          // Latitude, longitude and the three angles use two decimals, and altitude is shown in
          // whole metres.
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Latitude"), Value = $"{meta.Latitude:0.00}°"});
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Longitude"), Value = $"{meta.Longitude:0.00}°"});
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Altitude"), Value = $"{meta.Altitude:0} m"});
          ImageMetadataItems.Add(new MetaDataItem() { Text = "" });
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Pitch"), Value = $"{meta.Pitch:0.00}°"});
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Yaw"), Value = $"{meta.Yaw:0.00}°"});
          ImageMetadataItems.Add(new MetaDataItem(){Text = Strings.Lookup("Generic", "Roll"), Value = $"{meta.Roll:0.00}°"});
          ImageMetadataItems.Add(new MetaDataItem() { Text = "" });

          var gpsTime = "-";
          // DateTime.MinValue marks a missing GPS time, which is shown as "-".
          if (!meta.GpsTimeStampUTC.Equals(DateTime.MinValue))
          {
            // Note: use UTC as on the footer.
            gpsTime = meta.GpsTimeStampUTC.ToString("dd/MM/yyyy HH:mm:ss");
          }

          ImageMetadataItems.Add(new MetaDataItem()
          {
            Text    = Strings.Lookup("Generic", "Time (GPS)"), Tooltip = Strings.Lookup("Generic", "Time from GPS"),
            Value   = gpsTime
          });

          // Note: DateTimeOriginal from MetaData uses camera time. Use as shot time after processing (NOT UTC).
          string dateTimeOriginal = "-";
          // UT-2347: Bypass exception due to variations of datetime string format from camera.
          try
          {
            // Expects a date part with colons and a time part, separated by a space. The colons in
            // the date become slashes so that DateTime.Parse accepts it, and the Universal flags
            // keep the clock time from being shifted. If the split yields a single part, the "-"
            // placeholder stays. If only the parse fails, the half-converted string is kept as the
            // value. A null string also ends in the catch.
            var parts = meta.DateTimeOriginal.Split(" ");
            dateTimeOriginal = parts[0].Replace(":", "/") + " " + parts[1];
            dateTimeOriginal = DateTime.Parse(dateTimeOriginal, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal).ToString("dd/MM/yyyy HH:mm:ss");
          }
          catch(Exception e)
          {
            Logger.LogError("Could not get time. " + e.Message);
          }

          ImageMetadataItems.Add(new MetaDataItem()
          {
            Text    = Strings.Lookup("Generic", "Time (Exif)"), Tooltip = Strings.Lookup("Generic", "Camera time"),
            Value   = dateTimeOriginal
          });

          // This row appears only when custom information is present; its tooltip explains where
          // the text comes from.
          if (!String.IsNullOrEmpty(meta.CustomInformation))
          {
            ImageMetadataItems.Add(new MetaDataItem()
                                   {
                                     Text    = Strings.Lookup("Generic", "Custom Information"),
                                     Tooltip = Strings.Lookup("Generic", "'Custom information' that has been sent to\nthe camera for embedding in the IIQ files"),
                                     Value = meta.CustomInformation ?? "",
                                   });

          }

          // Camera Info Data
          CameraMetadataItems.Add(new MetaDataItem() { Text = Strings.Lookup("Generic", "Camera Model"), Value = meta.Model ?? ""});
          CameraMetadataItems.Add(new MetaDataItem() { Text = Strings.Lookup("Generic", "Camera Serial Number"), Value = meta.CameraSerialNo ?? ""});
          CameraMetadataItems.Add(new MetaDataItem() { Text = Strings.Lookup("Generic", "Lens Model"), Value = string.IsNullOrEmpty(meta.Lens) ? "N/A" :  meta.Lens ?? "" });

          // Firmware appears only in debug mode. The second comma-separated field is taken and the
          // (FWR) and (FWP) markers are removed. A value without a comma throws, and the outer
          // catch handles it.
          if (_uiConfigurationEventGroup.IsDebugMode.Data)
          {
            var firmware = "N/A";
            if (!string.IsNullOrEmpty(meta.Firmware))
            {
              firmware = meta.Firmware.Split(',')[1].Replace("(FWR)", "").Replace("(FWP)", "").Trim();
            }

            CameraMetadataItems.Add(new MetaDataItem() { Text = Strings.Lookup("Generic", "Firmware"), Value = firmware ?? "" });
          }
        }
      }
      catch (Exception e)
      {
        ImageMetadataItems.Add(new MetaDataItem() { Text = Strings.Lookup("Generic", "Metadata is not available")});
        Logger.LogError("Could not get metadata. " + e.Message);
      }
    }

    /// <summary>
    /// Loads a recipe's serialized ConvertConfig into the working config and copies each value into
    /// the event groups, which moves the widgets and informs subscribers. The guard makes this a
    /// no-op when a recipe with the same name is already loaded, unless force is set; SetToDefault
    /// and Cancel both force it. updateOriginalConvertConfig decides whether the loaded state
    /// becomes the baseline that Cancel returns to.
    /// </summary>
    public void SetConvertConfig(ProcessRecipe recipe, string convertString, bool updateOriginalConvertConfig = true,
                                 bool force                       = false)
    {
      if (!(_processRecipe == null || _processRecipe.Name != recipe.Name || _convertConfig is null || force)) return;

      _processRecipe = recipe;
      // When several recipes are enabled, the section title names the recipe being edited.
      if (_enableMultipleRecipes)
      {
        _recipeSections.Title = Strings.Lookup("Generic", "Adjustments of Recipe") + " \"" + _processRecipe.Name + "\"";
      } else
      {
        _recipeSections.Title = Strings.Lookup("Generic", "Adjustments") ?? "";
      }

      // The external calibration flag lives on the recipe, so its binding is refreshed whenever
      // the recipe is loaded.
      NotifyOfPropertyChange ("UseExternalGeometricCalibration");

      try
      {
        // A string that fails to deserialize falls back to a default ConvertConfig, so the rest of
        // the method still has a config to read.
        _convertConfig = ConvertConfig.Deserialize(convertString);
      }
      catch (Exception e)
      {
        Logger.LogWarning("AdjustmentView could not get ConvertConfig. Default values are used instead. " + e.Message);
        _convertConfig = new ConvertConfig();
      }

      // Setup remote events with valuess from convert config
      _adjustmentsEventGroup.AutoExposure.Data = _convertConfig.EnableAutoExposure;
      _adjustmentsEventGroup.Exposure.Data =_convertConfig.Exposure;
      _adjustmentsEventGroup.HighlightRecovery.Data = _convertConfig.HighlightRecovery;
      _adjustmentsEventGroup.ShadowRecovery.Data = _convertConfig.ShadowRecovery;
      // Picked points are cleared rather than loaded, because the config holds only the resulting
      // gain; the gain itself is restored as a red, green and blue triple.
      _adjustmentsEventGroup.WhiteBalanceGainPoints.SetToDefault();
      _adjustmentsEventGroup.WhiteBalanceGainValue.Data = (_convertConfig.WhiteBalanceGain.Red, _convertConfig.WhiteBalanceGain.Green, _convertConfig.WhiteBalanceGain.Blue);
      _adjustmentsEventGroup.WhiteBalanceMode.Data = _convertConfig.WhiteBalanceMode;
      _adjustmentsEventGroup.AerialDehazing.Data = _convertConfig.AerialDehazingAmount;
      _adjustmentsEventGroup.Brightness.Data =   _convertConfig.Brightness;
      _adjustmentsEventGroup.ChromaticAberration.Data = _convertConfig.ChromaticAberrationCorrectionEnabled;
      _adjustmentsEventGroup.ClarityFactor.Data = _convertConfig.Clarity.Factor;
      _adjustmentsEventGroup.ClarityMethod.Data = (ClarityMethod)_convertConfig.Clarity.Method;
      _adjustmentsEventGroup.ColorAntiAliasingEnabled.Data = _convertConfig.ColorAntiAliasingEnabled;
      _adjustmentsEventGroup.ColorNoiseReduction.Data = _convertConfig.ColorNoiseReductionAmount;
      _adjustmentsEventGroup.Contrast.Data = _convertConfig.Contrast;
      _adjustmentsEventGroup.DualExposureOutput.Data = _convertConfig.DualExposureOutput;
      _adjustmentsEventGroup.EnableLinearPath.Data = _convertConfig.EnableLinearPath;
      _adjustmentsEventGroup.Gain.Data = _convertConfig.Gain;
      _adjustmentsEventGroup.GeometricCalibrationEnabled.Data = _convertConfig.GeometricCorrectionEnabled;
      _adjustmentsEventGroup.GeometricCalibrationCompensationEnabled.Data = _convertConfig.GeometricCorrectionCompensationEnabled;
      _adjustmentsEventGroup.HaloSuppressionAmount.Data = _convertConfig.HaloSuppressionAmount;
      _adjustmentsEventGroup.LinearPathType.Data = _convertConfig.LinearPathType;
      _adjustmentsEventGroup.LightFalloffCorrectionEnabled.Data = _convertConfig.LightFalloffCorrectionEnabled;
      _adjustmentsEventGroup.LuminanceNoiseReduction.Data = _convertConfig.LuminanceNoiseReductionAmount;
      _adjustmentsEventGroup.NoiseReductionSinglePixel.Data = _convertConfig.NoiseReductionSinglePixel;
      _adjustmentsEventGroup.Saturation.Data = _convertConfig.Saturation;
      _adjustmentsEventGroup.WhiteLevelRed.Data = _convertConfig.WhiteLevel.Red;
      _adjustmentsEventGroup.BlackLevelRed.Data = _convertConfig.BlackLevel.Red;
      _adjustmentsEventGroup.WhiteLevelGreen.Data = _convertConfig.WhiteLevel.Green;
      _adjustmentsEventGroup.BlackLevelGreen.Data = _convertConfig.BlackLevel.Green;
      _adjustmentsEventGroup.WhiteLevelBlue.Data = _convertConfig.WhiteLevel.Blue;
      _adjustmentsEventGroup.BlackLevelBlue.Data = _convertConfig.BlackLevel.Blue;
      _adjustmentsEventGroup.MidtoneLevelRed.Data = _convertConfig.MidtoneLevel.Red;
      _adjustmentsEventGroup.MidtoneLevelGreen.Data = _convertConfig.MidtoneLevel.Green;
      _adjustmentsEventGroup.MidtoneLevelBlue.Data = _convertConfig.MidtoneLevel.Blue;
      // A missing output scale means no scaling and is shown as 1.
      if (_convertConfig.OutputScaleFactor != null)
      {
        _adjustmentsEventGroup.Scale.Data = (float)_convertConfig.OutputScaleFactor;
      }
      else
      {
        _adjustmentsEventGroup.Scale.Data = 1;
      }

      _adjustmentsEventGroup.SharpeningAmount.Data = _convertConfig.SharpeningAmount;
      _adjustmentsEventGroup.SharpeningRadius.Data = _convertConfig.SharpeningRadius;
      _adjustmentsEventGroup.SharpeningThreshold.Data = _convertConfig.SharpeningThreshold;
      _adjustmentsEventGroup.Orientation.Data = _convertConfig.Orientation;

      // Besides the nine level values set above, the levels view initializes itself from the
      // config and returns to its default tab.
      _levelsViewModel.InitializeLevels(_convertConfig);
      _levelsViewModel.SetDefaultTab();

      // Separate events for ICC profile and FilmCurve
      try
      {
        // Only the file name goes into the event group, and HandleDataEvent rebuilds the full path
        // from the color profile folder. Path.Combine returns the second part unchanged when it is
        // rooted, so an absolute name in the config is checked where it points. A null name makes
        // Path.Combine throw, and the catch treats that as no profile. A missing file clears the
        // profile and posts a status message.
        var colorProfilePath = Path.Combine(((IApplicationContext)Application.Current).ColorProfileFolder, _convertConfig.IccProfileFileName);
        if (string.IsNullOrEmpty(_convertConfig.IccProfileFileName)) // No ICC profile == None
        {
          _adjustmentsEventGroup.ColorProfileFile.Data = "";
        }
        else if (!File.Exists(colorProfilePath))
        {
          StatusBar.Status(Strings.Lookup("Generic", "Cannot find color profile (ICC): ") + colorProfilePath, 10);
          _adjustmentsEventGroup.ColorProfileFile.Data = "";
        }
        else
        {
          _adjustmentsEventGroup.ColorProfileFile.Data = Path.GetFileName(_convertConfig.IccProfileFileName);
        }
      }
      catch (Exception e)
      {
        _adjustmentsEventGroup.ColorProfileFile.Data = "";
        Logger.LogWarning("ImageSDK causes an exception when reading an empty color profile: " + e.Message);
      }

      try
      {
        // The film curve gets the same handling: empty means none, a missing file is cleared with
        // a status message, and otherwise only the bare file name is stored.
        var filmCurvePath = Path.Combine(((IApplicationContext)Application.Current).FilmCurveFolder, _convertConfig.FilmCurveFileName);
        if (string.IsNullOrEmpty(_convertConfig.FilmCurveFileName)) // No film curve == None
        {
          _adjustmentsEventGroup.FilmCurveFile.Data = "";
        }
        else if (!File.Exists(filmCurvePath))
        {
          StatusBar.Status(Strings.Lookup("Generic", "Cannot find film curve: ") + filmCurvePath, 10);
          _adjustmentsEventGroup.FilmCurveFile.Data = "";
        }
        else
        {
          _adjustmentsEventGroup.FilmCurveFile.Data = Path.GetFileName(_convertConfig.FilmCurveFileName);
        }
      }
      catch (Exception e)
      {
        _adjustmentsEventGroup.FilmCurveFile.Data = "";
        Logger.LogWarning("ImageSDK causes an exception when reading an empty FilmCurveFileName: " + e.Message);
      }

      if (updateOriginalConvertConfig)
      {
        // Stored as a clone, so later edits to _convertConfig don't change the baseline.
        _originalConvertConfig = _convertConfig.Clone();
      }
    }

    /// <summary>
    /// Over the image, only file drops are accepted and show the copy effect; anything else shows
    /// no drop.
    /// </summary>
    public void OnDragOverImage(EventArgs args)
    {
      if (args is not DragEventArgs { } e) return;
      e.Effects = e.Data.GetDataPresent(DataFormats.FileDrop) ? DragDropEffects.Copy : DragDropEffects.None;
      e.Handled = true;
    }

    public async void OnDropOnImage(EventArgs args)
    {
      // A drop may mix files and folders; AddFilesOrFolder sorts them out.
      if (args is not DragEventArgs e) return;
      var files = (string[]) e.Data.GetData(DataFormats.FileDrop);
      await AddFilesOrFolder(files);
      e.Handled = true;
    }

    public void OnDragOverWindow(EventArgs args)
    {
      // Disable dropping outside the panel.
      if (args is not DragEventArgs { } e) return;
      e.Effects = DragDropEffects.None;
      e.Handled = true;
    }

    /// <summary>
    /// Collects .iiq files from the dropped paths. A plain path is kept when its extension is .iiq
    /// in any letter case, and folders are searched recursively. After the files are added to the
    /// project, the first collected file becomes the current selection if the manager already lists
    /// an image with that raw path; otherwise the selection is left alone. The returned inner task
    /// is already complete, so awaiting the outer task is what waits for the work.
    /// </summary>
    public async Task<Task> AddFilesOrFolder(string[] files)
    {
      if (files is null) return Task.CompletedTask;

      var iiqFiles = new List<string>();
      foreach (var path in files)
      {
        if (Directory.Exists(path) == false)
        {
          var extension = Path.GetExtension(path)?.ToLower();
          if (extension == ".iiq")
          {
            iiqFiles.Add(path);
          }
        }
        else
        {
          foreach (var iiq in EnumerateIiqFilesSafe(path))
          {
            iiqFiles.Add(iiq);
          }
        }
      }

      if (iiqFiles.Count > 0)
      {
        await AddIIQFiles(iiqFiles);
        // set Current Selected Image 
        var firstFile = iiqFiles.FirstOrDefault();
        var imageFile = _imageFileManager.Images.FirstOrDefault(i => i.ScpRawPath == firstFile);
        if(imageFile!= null)
        {
          _imageFileManager.CurrentSelectedImage = imageFile;
        }
      }
      return Task.CompletedTask;
    }

    /// <summary>
    /// Walks the folder tree with an explicit stack instead of recursion and yields files lazily as
    /// each folder is read. A folder whose files can't be listed is skipped together with its
    /// subfolders, and the scan goes on with the others. A folder's files are yielded before its
    /// subfolders are queued. Because the stack is last in, first out, the last listed subfolder is
    /// scanned next.
    /// </summary>
    private static IEnumerable<string> EnumerateIiqFilesSafe(string rootFolder)
    {
      var directoriesToScan = new Stack<string>();
      directoriesToScan.Push(rootFolder);

      while (directoriesToScan.Count > 0)
      {
        var currentDirectory = directoriesToScan.Pop();

        string[] filesInCurrentDirectory;
        try
        {
          filesInCurrentDirectory = Directory.GetFiles(currentDirectory, "*.iiq", SearchOption.TopDirectoryOnly);
        }
        catch (UnauthorizedAccessException)
        {
          continue; // skip inaccessible folders
        }
        catch (DirectoryNotFoundException)
        {
          continue; // skip folders deleted/removed during enumeration
        }
        catch (IOException)
        {
          continue; // skip transient I/O issues
        }

        foreach (var iiqFile in filesInCurrentDirectory)
        {
          yield return iiqFile;
        }

        string[] subDirectories;
        try
        {
          subDirectories = Directory.GetDirectories(currentDirectory);
        }
        catch (UnauthorizedAccessException)
        {
          continue; // skip inaccessible folders
        }
        catch (DirectoryNotFoundException)
        {
          continue; // skip folders deleted/removed during enumeration
        }
        catch (IOException)
        {
          continue; // skip transient I/O issues
        }

        foreach (var subDirectory in subDirectories)
        {
          directoriesToScan.Push(subDirectory);
        }
      }
    }

    /// <summary>
    /// Adds the files to the current project. Without a project, nothing is added and only a debug
    /// line is logged. If TryAddImages returns false, the failure is logged rather than shown to
    /// the user.
    /// </summary>
    private async Task AddIIQFiles(List<string> fileList)
    {
      Logger.LogDebug($"Adding {fileList.Count} IIQ files");
      var project = _projectManager.CurrentProject;
      if (project is null)
      {
        Logger.LogDebug("No current project");
        return;
      }

      if (!await project.TryAddImages(fileList))
      {
        Logger.LogWarning("Unable to add all images to project");
      }
    }

    /// <summary>
    /// Handles dragging the navigator rectangle. The first move event caches the sender as the
    /// preview Image, and OnPreviewMouseDown needs that cached image, so a click before any move is
    /// ignored. A drag only acts while the rectangle is shown and the pointer stays inside the
    /// preview. Moving with no button pressed ends the drag, as OnPreviewMouseUp also does.
    /// </summary>
    public void OnPreviewMouseMove(object sender, MouseEventArgs e)
    {
      if (_previewImage == null)
      {
        _previewImage = sender as Image;
        if (_previewImage == null) return;
      }

      var pos = e.GetPosition(_previewImage);
      // OK Left pressed
      if (e.LeftButton == MouseButtonState.Pressed)
      {
        if (_isPreviewMouseDown && ShowPreview)
        {
          if (pos.X < 0 || pos.X >= ActualWidthPreview) return;
          if (pos.Y < 0 || pos.Y >= ActualHeightPreview) return;

          // Drag Crop

          // Mouse position within the preview window of the image
          var relativePosition        = pos;
          // The offset is measured from the mouse-down point and applied to the crop saved at that
          // moment, so the rectangle moves by the drag distance instead of jumping to the pointer.
          relativePosition.X -= _previewMouseDownPosition.X;
          relativePosition.Y -= _previewMouseDownPosition.Y;

          // Ratio from viewed to total image
          double ratioPreview = ImageWidth / (double) ActualWidthPreview;

          // Scaled todistance within the image in pixels
          relativePosition.X *= ratioPreview;
          // Both axes use the width ratio. For example, an image 4000 wide in a preview 320 wide
          // gives 12.5, so an 8 pixel drag moves the crop by 100 image pixels.
          relativePosition.Y *= ratioPreview;

          SetCropTopLeft(_cropBeforeDrag.X + relativePosition.X,
                         _cropBeforeDrag.Y + relativePosition.Y);
        }
      }
      else // No mouse button pressed
      {
        _isPreviewMouseDown = false;
      }
    }

    /// <summary>
    /// Tells double-clicks from single clicks using the system double-click time and drag
    /// distances. A second click within that time and distance centres the crop on the clicked
    /// point. Any other click is recorded and starts a drag from the current crop.
    /// </summary>
    public void OnPreviewMouseDown(object sender, MouseEventArgs e)
    {
      if (_previewImage == null)
      {
        return;
      }

      var mousePosition = e.GetPosition(_previewImage);
      var now = DateTime.Now;

      if ((now - _lastClickTime).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime &&
          Math.Abs(mousePosition.X - _lastClickPosition.X) <= SystemParameters.MinimumHorizontalDragDistance &&
          Math.Abs(mousePosition.Y - _lastClickPosition.Y) <= SystemParameters.MinimumVerticalDragDistance)
      {
        // Double-click:
        var relativePosition = new WindowsPoint(mousePosition.X / ActualWidthPreview * ImageWidth, mousePosition.Y / ActualHeightPreview * ImageHeight);
        // The click is mapped to image pixels, and the crop size saved at the last mouse-down is
        // centred on it. Clicking (160, 120) on a 320 by 240 preview of a 4000 by 3000 image gives
        // (2000, 1500), and a 1000 by 750 crop then starts at (1500, 1125).
        var newCornerPosition = new WindowsPoint(relativePosition.X - _cropBeforeDrag.Width / 2d, relativePosition.Y - _cropBeforeDrag.Height / 2d);
        SetCropTopLeft(newCornerPosition.X, newCornerPosition.Y);
        
        // Clearing the last click means a third quick click starts a new pair instead of counting
        // as another double-click.
        _lastClickTime   = DateTime.MinValue;
        _lastClickPosition = default;
        return;
      }
      
      _lastClickTime = now;
      _lastClickPosition = mousePosition;
      // Handled stays false, so the event keeps routing to other WPF handlers.
      e.Handled = false;

      // Single click
      // OK Left pressed
      if (ShowPreview)
      {
        _previewMouseDownPosition = mousePosition;
        _cropBeforeDrag = ImageViewModel.Crop;
        _isPreviewMouseDown = true;
      }
      _previewMouseDownPosition = mousePosition;
      _cropBeforeDrag = ImageViewModel.Crop;
      _isPreviewMouseDown = true;
    }

    public void OnPreviewMouseUp(object sender, MouseEventArgs e)
    {
      _isPreviewMouseDown = false;
    }
    /// <summary>
    /// Converts a position in image pixels to the image view's zoomed coordinates by multiplying by
    /// its zoom level; for example, (1500, 1125) at zoom 0.5 becomes (750, 562.5).
    /// </summary>
    private void SetCropTopLeft(double x, double y)
    {
      ImageViewModel.SetCropTopLeft(x * ImageViewModel.ZoomLevel, y * ImageViewModel.ZoomLevel);
    }

    /// <summary>
    /// Resets each adjustment to a fresh ConvertConfig, forcing the reload even for the same
    /// recipe, and makes those defaults the new baseline for Cancel. It then ends any white balance
    /// picking and clears the picked points from the image view.
    /// </summary>
    public void SetToDefault()
    {
      // Get the default convert config serialized
      var defaultConvert = new ConvertConfig();
      var convertString = defaultConvert.Serialize();

      // and make the image viewmodel use it
      SetConvertConfig(_processRecipe, convertString, true, true);

      // Release the WhiteBalance gain setting widget
      _adjustmentsEventGroup.WhiteBalancePicker.Data = false;
      ImageViewModel.WbItemsRaw.Clear(); // Remove red points
      ImageViewModel.UpdateWbPoints(); // clear list of picked white balances
    }

    /// <summary>
    /// Reloads the stored baseline without replacing it, so repeated cancels return to the same
    /// state, and then saves the recipe with that state.
    /// </summary>
    public void Cancel()
    {
      // Get original convert config string.
      var convertString = _originalConvertConfig.Serialize();

      // Set convert config to that state
      SetConvertConfig(_processRecipe, convertString, false, true);

      // Save recipe again
      SaveRecipe();
    }

    /// <summary>
    /// Update DataEvents in EventGroups
    /// </summary>
    private void SubscribeToEvents()
    {
      // All subscriptions share one dispatcher, which calls HandleDataEvent through the Dispatcher
      // of the thread that builds this view model, at Normal priority.
      _dataEventDispatcher =
        new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);
      _adjustmentsEventGroup.AutoExposure.Subscribe(_dataEventDispatcher, (int) EventId.AutoExposureEvent);
      _adjustmentsEventGroup.Exposure.Subscribe(_dataEventDispatcher, (int) EventId.ExposureChangedEvent);
      _adjustmentsEventGroup.HighlightRecovery.Subscribe(_dataEventDispatcher, (int) EventId.HighlightChangedEvent);
      _adjustmentsEventGroup.ShadowRecovery.Subscribe(_dataEventDispatcher, (int) EventId.ShadowChangedEvent);
      _adjustmentsEventGroup.WhiteBalancePicker.Subscribe(_dataEventDispatcher, (int) EventId.PickerChangedEvent);
      _adjustmentsEventGroup.WhiteBalanceGainPoints.Subscribe(_dataEventDispatcher, (int) EventId.WhiteBalanceGainChangedEvent);
      _adjustmentsEventGroup.WhiteBalanceGainValue.Subscribe(_dataEventDispatcher, (int) EventId.WhiteBalanceGainValueChangedEvent);
      _adjustmentsEventGroup.WhiteBalanceMode.Subscribe(_dataEventDispatcher, (int) EventId.WhiteBalanceModeChangedEvent);
      _adjustmentsEventGroup.AerialDehazing.Subscribe(_dataEventDispatcher, (int) EventId.AerialDehazingChangedEvent);
      _adjustmentsEventGroup.Brightness.Subscribe(_dataEventDispatcher, (int) EventId.BrightnessChangedEvent);
      _adjustmentsEventGroup.ChromaticAberration.Subscribe(_dataEventDispatcher, (int) EventId.ChromaticAberrationChangedEvent);
      _adjustmentsEventGroup.ClarityFactor.Subscribe(_dataEventDispatcher, (int) EventId.ClarityChangedEvent);
      // The clarity factor and method share one id because ConvertConfig sets them together.
      _adjustmentsEventGroup.ClarityMethod.Subscribe(_dataEventDispatcher, (int) EventId.ClarityChangedEvent);
      _adjustmentsEventGroup.ColorAntiAliasingEnabled.Subscribe(_dataEventDispatcher, (int) EventId.ColorAntiAliasingEnabledChangedEvent);
      _adjustmentsEventGroup.ColorNoiseReduction.Subscribe(_dataEventDispatcher, (int)EventId.ColorNoiseChangedEvent);
      _adjustmentsEventGroup.Contrast.Subscribe(_dataEventDispatcher, (int) EventId.ContrastChangedEvent);
      _adjustmentsEventGroup.DualExposureOutput.Subscribe(_dataEventDispatcher, (int) EventId.DualExposureOutputChangedEvent);
      _adjustmentsEventGroup.EnableLinearPath.Subscribe(_dataEventDispatcher, (int) EventId.EnableLinearPathChangedEvent);
      _adjustmentsEventGroup.Gain.Subscribe(_dataEventDispatcher, (int) EventId.GainChangedEvent);
      _adjustmentsEventGroup.GeometricCalibrationEnabled.Subscribe(_dataEventDispatcher, (int) EventId.GeometricCalibrationEnabledChangedEvent);
      _adjustmentsEventGroup.GeometricCalibrationCompensationEnabled.Subscribe(_dataEventDispatcher, (int) EventId.GeometricCalibrationCompensationEnabledChangedEvent);
      _adjustmentsEventGroup.HaloSuppressionAmount.Subscribe(_dataEventDispatcher, (int) EventId.HaloSuppressionAmountChangedEvent);
      _adjustmentsEventGroup.LightFalloffCorrectionEnabled.Subscribe(_dataEventDispatcher, (int) EventId.LightFalloffChangedEvent);
      _adjustmentsEventGroup.LinearPathType.Subscribe(_dataEventDispatcher, (int) EventId.LinearPathTypeChangedEvent);
      _adjustmentsEventGroup.LuminanceNoiseReduction.Subscribe(_dataEventDispatcher, (int)EventId.LuminanceNoiseChangedEvent);
      _adjustmentsEventGroup.NoiseReductionSinglePixel.Subscribe(_dataEventDispatcher, (int) EventId.NoiseReductionSinglePixelChangedEvent);
      _adjustmentsEventGroup.Saturation.Subscribe(_dataEventDispatcher, (int) EventId.SaturationChangedEvent);
      _adjustmentsEventGroup.Scale.Subscribe(_dataEventDispatcher, (int) EventId.ScaleChangedEvent);
      _adjustmentsEventGroup.Sharpening.Subscribe(_dataEventDispatcher, (int) EventId.SharpeningChangedEvent);
      _adjustmentsEventGroup.SharpeningAmount.Subscribe(_dataEventDispatcher, (int) EventId.SharpeningAmountChangedEvent);
      _adjustmentsEventGroup.SharpeningRadius.Subscribe(_dataEventDispatcher, (int) EventId.SharpeningRadiusChangedEvent);
      _adjustmentsEventGroup.SharpeningThreshold.Subscribe(_dataEventDispatcher, (int) EventId.SharpeningThresholdChangedEvent);
      _adjustmentsEventGroup.Orientation.Subscribe(_dataEventDispatcher, (int) EventId.OrientationChangedEvent);
      // All nine level values share LevelsChangedEvent, and that case rebuilds the three level
      // colors at once.
      _adjustmentsEventGroup.BlackLevelRed.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.BlackLevelGreen.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.BlackLevelBlue.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.MidtoneLevelRed.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.MidtoneLevelGreen.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.MidtoneLevelBlue.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.WhiteLevelRed.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.WhiteLevelGreen.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.WhiteLevelBlue.Subscribe(_dataEventDispatcher, (int) EventId.LevelsChangedEvent);
      _adjustmentsEventGroup.ColorProfileFile.Subscribe(_dataEventDispatcher, (int) EventId.ColorProfileFileChangedEvent);
      _adjustmentsEventGroup.FilmCurveFile.Subscribe(_dataEventDispatcher, (int) EventId.FilmCurveFileChangedEvent);
      _adjustmentsEventGroup.CancelEvent.Subscribe(_dataEventDispatcher, (int) EventId.CancelChangesEvent);

      // We want to update the whole window if an option changes
      _uiConfigurationEventGroup.ImageInfoShowThumbnails.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.ShowImageInformation.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.IsCameraInfoExpanded.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.IsAdjustmentHistogramExpanded.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.IsAdjustmentPreviewExpanded.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.IsAdjustmentsExpanded.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.IsProfileSettingsExpanded.Subscribe(_dataEventDispatcher, (int) EventId.SettingsChangedEvent);
      _uiConfigurationEventGroup.ShowAdvancedAdjustments.Subscribe(_dataEventDispatcher,(int)EventId.ShowAdvancedSettingsChange);
      _uiConfigurationEventGroup.ShowAllFilmCurves.Subscribe(_dataEventDispatcher, (int) EventId.ShowAllFilmCurvesChangedEvent);
      _uiConfigurationEventGroup.NormalizeHistogram.Subscribe(_dataEventDispatcher, (int) EventId.NormalizeHistogramChangedEvent);
    }


    /// <summary>
    /// Client ids passed to Subscribe and handed back as ints to HandleDataEvent. The enum is
    /// private and used only in this class, so its values just need to stay distinct.
    /// </summary>
    private enum EventId
    {
      ExposureChangedEvent,
      HighlightChangedEvent,
      ShadowChangedEvent,
      SharpeningChangedEvent,
      ColorNoiseChangedEvent,
      LuminanceNoiseChangedEvent,
      ChromaticAberrationChangedEvent,
      AerialDehazingChangedEvent,
      BrightnessChangedEvent,
      ClarityChangedEvent,
      ColorAntiAliasingEnabledChangedEvent,
      ContrastChangedEvent,
      DualExposureOutputChangedEvent,
      EnableLinearPathChangedEvent,
      GainChangedEvent,
      GeometricCalibrationEnabledChangedEvent,
      GeometricCalibrationCompensationEnabledChangedEvent,
      HaloSuppressionAmountChangedEvent,
      LightFalloffChangedEvent,
      LinearPathTypeChangedEvent,
      NoiseReductionSinglePixelChangedEvent,
      SaturationChangedEvent,
      ScaleChangedEvent,
      SharpeningAmountChangedEvent,
      SharpeningRadiusChangedEvent,
      SharpeningThresholdChangedEvent,
      WhiteBalanceModeChangedEvent,
      PickerChangedEvent,
      WhiteBalanceGainChangedEvent,
      WhiteBalanceGainValueChangedEvent,
      CancelChangesEvent,
      AutoExposureEvent,
      OrientationChangedEvent,
      LevelsChangedEvent,
      ColorProfileFileChangedEvent,
      FilmCurveFileChangedEvent,
      ShowAdvancedSettingsChange,
      ShowAllFilmCurvesChangedEvent,
      NormalizeHistogramChangedEvent,
      SettingsChangedEvent,
    }

    /// <summary>
    /// Call back function on data event. Here all data events are set in convertConfig
    /// and calls for an update of processing/recipe
    /// </summary>
    /// <param name="clientId"></param>
    /// <param name="dataEvent"></param>
    public void HandleDataEvent(int clientId, DataEventBase dataEvent)
    {
      // Each case copies the changed event group value into _convertConfig. After the switch,
      // every case except NormalizeHistogramChangedEvent, and any unknown id as well, reprocesses
      // the image with the updated config and saves the recipe. Even UI-only changes such as
      // expander states therefore lead to a save.
      switch (clientId)
      {
        case (int)EventId.AutoExposureEvent: 
          _convertConfig.EnableAutoExposure = _adjustmentsEventGroup.AutoExposure.Data;
          break;
        case (int)EventId.ExposureChangedEvent:
          _convertConfig.Exposure = _adjustmentsEventGroup.Exposure.Data;
          break;
        case (int)EventId.HighlightChangedEvent:
          _convertConfig.HighlightRecovery = _adjustmentsEventGroup.HighlightRecovery.Data;
          break;
        case (int)EventId.ShadowChangedEvent:
          _convertConfig.ShadowRecovery = _adjustmentsEventGroup.ShadowRecovery.Data;
          break;
        case (int)EventId.AerialDehazingChangedEvent:
          _convertConfig.AerialDehazingAmount = _adjustmentsEventGroup.AerialDehazing.Data;
          break;
        case (int)EventId.BrightnessChangedEvent:
          _convertConfig.Brightness = _adjustmentsEventGroup.Brightness.Data;
          break;
        case (int)EventId.ChromaticAberrationChangedEvent:
          _convertConfig.ChromaticAberrationCorrectionEnabled = _adjustmentsEventGroup.ChromaticAberration.Data;
          break;
        case (int)EventId.ClarityChangedEvent:
          // Either of the two sources may have changed, so both current values are read and set
          // together.
          var method = (int)_adjustmentsEventGroup.ClarityMethod.Data;
          var factor = _adjustmentsEventGroup.ClarityFactor.Data;
          _convertConfig.SetClarity(method, factor);
          break;
        case (int)EventId.ColorAntiAliasingEnabledChangedEvent:
          _convertConfig.ColorAntiAliasingEnabled = _adjustmentsEventGroup.ColorAntiAliasingEnabled.Data;
          break;
        case (int)EventId.ColorNoiseChangedEvent:
          _convertConfig.ColorNoiseReductionAmount = _adjustmentsEventGroup.ColorNoiseReduction.Data;
          break;
        case (int)EventId.ContrastChangedEvent:
          _convertConfig.Contrast = _adjustmentsEventGroup.Contrast.Data;
          break;
        case (int)EventId.DualExposureOutputChangedEvent:
          _convertConfig.DualExposureOutput = _adjustmentsEventGroup.DualExposureOutput.Data;
          break;
        case (int)EventId.EnableLinearPathChangedEvent:
          _convertConfig.EnableLinearPath = _adjustmentsEventGroup.EnableLinearPath.Data;
          break;
        case (int)EventId.GainChangedEvent:
          _convertConfig.Gain = _adjustmentsEventGroup.Gain.Data;
          break;
        case (int)EventId.GeometricCalibrationEnabledChangedEvent:
          _convertConfig.GeometricCorrectionEnabled =  _adjustmentsEventGroup.GeometricCalibrationEnabled.Data;
          break;
        case (int)EventId.GeometricCalibrationCompensationEnabledChangedEvent:
          _convertConfig.GeometricCorrectionCompensationEnabled = _adjustmentsEventGroup.GeometricCalibrationCompensationEnabled.Data;
          break;
        case (int)EventId.HaloSuppressionAmountChangedEvent:
          _convertConfig.HaloSuppressionAmount = _adjustmentsEventGroup.HaloSuppressionAmount.Data;
          break;
        case (int)EventId.LightFalloffChangedEvent:
          _convertConfig.LightFalloffCorrectionEnabled = _adjustmentsEventGroup.LightFalloffCorrectionEnabled.Data;
          break;
        case (int)EventId.LinearPathTypeChangedEvent:
          _convertConfig.LinearPathType = _adjustmentsEventGroup.LinearPathType.Data;
          break;
        case (int)EventId.LuminanceNoiseChangedEvent:
          _convertConfig.LuminanceNoiseReductionAmount = _adjustmentsEventGroup.LuminanceNoiseReduction.Data;
          break;
        case (int)EventId.NoiseReductionSinglePixelChangedEvent:
          _convertConfig.NoiseReductionSinglePixel = _adjustmentsEventGroup.NoiseReductionSinglePixel.Data;
          break;
        case (int)EventId.SaturationChangedEvent:
          _convertConfig.Saturation = _adjustmentsEventGroup.Saturation.Data;
          break;
        case (int)EventId.ScaleChangedEvent:
          _convertConfig.SetOutputScale(_adjustmentsEventGroup.Scale.Data);
          break;
        case (int)EventId.OrientationChangedEvent:
          _convertConfig.SetOrientation(_adjustmentsEventGroup.Orientation.Data);
          // UT-2473: Auto crop when rotating
          if (Image != null)
          {
            // When the rotation changes while an image is loaded, the zoom is reset, the preview
            // size is recomputed for the rotated thumbnail, the image view's items are removed,
            // and the thumbnail binding is refreshed.
            ImageViewModel.ResetZoom();
            GetPreviewImageFormat();
            ImageViewModel.OnRemoveAll();
            NotifyOfPropertyChange(() =>Preview);
          }
          break;
        case  (int) EventId.SharpeningChangedEvent:
          // Sharpening itself is not stored in the config. Toggling it writes values to the five
          // related event groups, and each of those arrives here as its own event. Turning it off
          // restores the ConvertConfig range defaults; turning it on applies fixed values: amount
          // 1.87, radius 1.0, threshold 1.0, luminance noise 0.6 and color noise 0.5.
          if (!_adjustmentsEventGroup.Sharpening.Data)
          {
            // set defaults
            _adjustmentsEventGroup.SharpeningAmount.Data =
              ConvertConfig.SharpeningAmountRange.DefaultValue.GetValueOrDefault();
            _adjustmentsEventGroup.SharpeningRadius.Data          = ConvertConfig.SharpeningRadiusRange.DefaultValue.GetValueOrDefault();
            _adjustmentsEventGroup.SharpeningThreshold.Data       = ConvertConfig.SharpeningThresholdRange.DefaultValue.GetValueOrDefault();
            _adjustmentsEventGroup.LuminanceNoiseReduction.Data   = ConvertConfig.LuminanceNoiseReductionAmountRange.DefaultValue.GetValueOrDefault();
            _adjustmentsEventGroup.ColorNoiseReduction.Data = ConvertConfig.ColorNoiseReductionAmountRange.DefaultValue.GetValueOrDefault();
          }
          else
          {
            _adjustmentsEventGroup.SharpeningAmount.Data    = 1.87f;
            _adjustmentsEventGroup.SharpeningRadius.Data    = 1.0f;
            _adjustmentsEventGroup.SharpeningThreshold.Data = 1.0f;
            _adjustmentsEventGroup.LuminanceNoiseReduction.Data = 0.6f;
            _adjustmentsEventGroup.ColorNoiseReduction.Data = 0.5f;
          }

          break;
        case (int) EventId.SharpeningAmountChangedEvent:
          _convertConfig.SharpeningAmount = _adjustmentsEventGroup.SharpeningAmount.Data;
          break;
        case (int) EventId.SharpeningRadiusChangedEvent:
          _convertConfig.SharpeningRadius = _adjustmentsEventGroup.SharpeningRadius.Data;
          break;
        case (int) EventId.SharpeningThresholdChangedEvent:
          _convertConfig.SharpeningThreshold = _adjustmentsEventGroup.SharpeningThreshold.Data;
          break;
        case (int) EventId.WhiteBalanceModeChangedEvent:
          _convertConfig.WhiteBalanceMode = _adjustmentsEventGroup.WhiteBalanceMode.Data;
          // The gain is used only in Picked mode; every other mode stores a zero gain.
          if (_adjustmentsEventGroup.WhiteBalanceMode.Data == WhiteBalanceMode.Picked)
          {
            _convertConfig.WhiteBalanceGain = new Color(_adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainRed,
                                                        _adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainGreen,
                                                        _adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainBlue);
          }
          else
          {
            _convertConfig.WhiteBalanceGain = new Color(0, 0, 0);
          }

          break;

        // Picked Gain Points list
        case (int) EventId.WhiteBalanceGainChangedEvent:
          // The picked gain is recomputed from scratch each time the point list changes. An empty
          // list leaves the gain and the mode as they were.
          _wbGain.Clear(); 
          // Loop through all picked points of the current image
          if (_adjustmentsEventGroup.WhiteBalanceGainPoints.Data.Count > 0) 
          {
            foreach (var point in _adjustmentsEventGroup.WhiteBalanceGainPoints.Data)
            {
              var p = new Point2D {x = point.X, y = point.Y};
              const int kRadiusPoint = 4;

              // Get White Balance Gain from one point, using a copy of the converconfig 
              // without 90° rotation and zoom
              var convertConfigUncropped = _convertConfig.Clone();
              convertConfigUncropped.ResetCrop();
              convertConfigUncropped.ResetOutputScaling();
              convertConfigUncropped.SetOrientation(OrientationMode.AsShot);
              var wbGain = ImageViewModel.RawImage.PickWhiteBalanceGain(convertConfigUncropped, p, kRadiusPoint);
              _wbGain.Add((wbGain.Red, wbGain.Green, wbGain.Blue));
            }

            // Get average
            var gainRed = 0f;
            var gainGreen = 0f;
            var gainBlue = 0f;
            foreach (var g in _wbGain)
            {
              gainRed += g.gainRed;
              gainGreen += g.gainGreen;
              gainBlue += g.gainBlue;
            }
            // The Count > 0 guard above means this average never divides by zero. For example,
            // gains (1.2, 1.0, 1.6) and (1.4, 1.0, 1.8) average to (1.3, 1.0, 1.7).
            gainRed /= _wbGain.Count;
            gainGreen /= _wbGain.Count;
            gainBlue /= _wbGain.Count;

            Logger.LogInformation($"Add Wb gain {gainRed} {gainGreen} {gainBlue}");

            // Set event to update _convertConfig.WhiteBalanceGain
            _adjustmentsEventGroup.WhiteBalanceGainValue.Data = (gainRed, gainGreen, gainBlue);
            // Set event to update Setting
            _adjustmentsEventGroup.WhiteBalanceMode.Data = WhiteBalanceMode.Picked;
          }

          break;
        case (int) EventId.WhiteBalanceGainValueChangedEvent:
          // A new gain is applied only in Picked mode, matching the WhiteBalanceModeChangedEvent
          // case.
          if (_adjustmentsEventGroup.WhiteBalanceMode.Data == WhiteBalanceMode.Picked)
          {
            _convertConfig.WhiteBalanceGain = new Color(_adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainRed,
                                                        _adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainGreen,
                                                        _adjustmentsEventGroup.WhiteBalanceGainValue.Data.gainBlue);
          } else
          {
            _convertConfig.WhiteBalanceGain = new Color(0, 0, 0);
          }

          break;
        case (int) EventId.LevelsChangedEvent:
          // A change to any one of the nine level values rewrites all three level colors from the
          // event groups.
          _convertConfig.BlackLevel = new Color(_adjustmentsEventGroup.BlackLevelRed.Data,
                                                _adjustmentsEventGroup.BlackLevelGreen.Data,
                                                _adjustmentsEventGroup.BlackLevelBlue.Data);
          _convertConfig.MidtoneLevel = new Color(_adjustmentsEventGroup.MidtoneLevelRed.Data,
                                                    _adjustmentsEventGroup.MidtoneLevelGreen.Data,
                                                    _adjustmentsEventGroup.MidtoneLevelBlue.Data);
          _convertConfig.WhiteLevel = new Color(_adjustmentsEventGroup.WhiteLevelRed.Data,
                                                _adjustmentsEventGroup.WhiteLevelGreen.Data,
                                                _adjustmentsEventGroup.WhiteLevelBlue.Data);
          break;

        // Reset WB Alternatives, Cancel changes,
        case (int) EventId.CancelChangesEvent:
          // The Reset button in the adjustments header sets CancelEvent. It is acted on only while
          // true, and it is set back to false after Cancel so the button can fire again.
          if (_adjustmentsEventGroup.CancelEvent.Data)
          {
            Cancel();
            _adjustmentsEventGroup.CancelEvent.Data = false;
          }
          break;
        case (int) EventId.ColorProfileFileChangedEvent:
          // If there's a color profile set, this will update _convertConfig.IccProfileFileName using 
          // the global color profile folder the result will look like something like:
          // "C:\ProgramData\P1\BundleSdk\ColorProfiles\IxdeVikIQ4100MP-SRGB.icm"
          if (!string.IsNullOrEmpty(_adjustmentsEventGroup.ColorProfileFile.Data))
          {
            // Color profiles are read from: ImageFile.ColorProfileFolder
            var path = Path.Combine(((IApplicationContext)Application.Current).ColorProfileFolder,_adjustmentsEventGroup.ColorProfileFile.Data);
            _convertConfig.SetIccProfile(path);
          }
          else // If no Color Profile is set, set _convertConfig.IccProfileFileName to an empty string, meaning sRGB
          {
            _convertConfig.SetIccProfile(string.Empty);
          }
          // Brings the combo box in line with the stored profile; see UpdateColorProfileList.
          UpdateColorProfileList();
          break;
        case (int)EventId.FilmCurveFileChangedEvent:
          if (!string.IsNullOrEmpty(_adjustmentsEventGroup.FilmCurveFile.Data))
          {
            // FilmCurves are read from: ImageFile.FilmCurveFolder
            var path = Path.Combine(((IApplicationContext)Application.Current).FilmCurveFolder, _adjustmentsEventGroup.FilmCurveFile.Data);
            _convertConfig.SetFilmCurve(path);
          }
          else // If no Film Curve is set, set _convertConfig.FilmCurveFileName to an empty string, meaning Default
          {
            _convertConfig.SetFilmCurve(string.Empty);
          }
          UpdateFilmCurveList();
          break;
        case (int) EventId.SettingsChangedEvent:
          // This is called in case there are changes to ShowPicks or ImageInfoShowThumbnails
          // which is visual only and can be as simple as these notifications
          NotifyOfPropertyChange(nameof(ShowThumbnails));
          NotifyOfPropertyChange(nameof(IsImageInfoExpanded));
          NotifyOfPropertyChange(nameof(IsCameraInfoExpanded));
          NotifyOfPropertyChange(nameof(IsAdjustmentsExpanded));
          NotifyOfPropertyChange(nameof(IsImagePreviewExpanded));
          NotifyOfPropertyChange(nameof(IsImageHistogramExpanded));
          NotifyOfPropertyChange(nameof(IsProfileSettingsExpanded));
          break;
        case (int) EventId.ShowAdvancedSettingsChange:
          NotifyOfPropertyChange(() => ShowAdvancedSettings);
          break;
        case (int) EventId.ShowAllFilmCurvesChangedEvent:
          // The film curve list is rebuilt because its filter depends on this flag.
          InitializeFilmCurves();
          break;
        case (int) EventId.NormalizeHistogramChangedEvent:
          // Update histogram view with latest known displayed histogram data
          UpdateHistogram(_latestDisplayedHistogram);
          return; // No need to force update when changing the histogram visualization (UT-2307)
      }

      // Update processing
      ImageViewModel.UpdateConvertConfig(_convertConfig);

      // Save recipe automatically
      SaveRecipe();
    }

    /// <summary>
    /// Called when the picker setting is reset: it clears the picked points and the gain in the
    /// event groups and removes the image view's items.
    /// </summary>
    public void RestoreWhiteBalance()
    {
      _adjustmentsEventGroup.WhiteBalanceGainPoints.SetToDefault();
      _adjustmentsEventGroup.WhiteBalanceGainValue.SetToDefault(); 
      ImageViewModel.OnRemoveAll();
    }

    /// <summary>
    /// Copies the picker rectangles' positions into the event group, which makes HandleDataEvent
    /// recompute the gain. It also remembers, by file name, which image the points were picked on.
    /// </summary>
    public void UpdatePicker(ObservableCollection<ImageViewModel.RectItem> points)
    {
      var mypoints = new List<WindowsPoint>();
      foreach (var p in points)
      {
        mypoints.Add(new WindowsPoint(p.X, p.Y));
      }
      _adjustmentsEventGroup.WhiteBalanceGainPoints.Data = mypoints;
      _wbImageId = _image?.FileName;
    }

    /// <summary>
    /// When the last point is removed on the image where the points were picked, the point list is
    /// reset to its default instead of being set to an empty list. In every other case, the
    /// remaining positions are written as in UpdatePicker, and _wbImageId is left unchanged.
    /// </summary>
    public void RemovePicker(ObservableCollection<ImageViewModel.RectItem> points)
    {
      var numPoints = points.Count;
      if (numPoints == 0)
      {
        // UT-1284: If no points, remove the white balance points for this image, i.e. reset it.
        if (_wbImageId == _image?.FileName)
        {
          _adjustmentsEventGroup.WhiteBalanceGainPoints.SetToDefault();
          return;
        }
      }
      var mypoints = new List<WindowsPoint>();
      foreach (var p in points)
      {
        mypoints.Add(new WindowsPoint(p.X, p.Y));
      }

      _adjustmentsEventGroup.WhiteBalanceGainPoints.Data = mypoints;
    }

    /// <summary>
    /// Each call opens the same calibration editor instance as a dialog.
    /// </summary>
    public void OnOpenCalibrationsWindow()
    {
      _windowManager.ShowDialogAsync(_calibrationEditorWindowViewModel);
    }

    #region Histogram

    /// <summary>
    /// Fills the stage list on the first read of HistogramStages. Each item calls
    /// OnHistogramStageSelected when chosen, and the item matching ImageViewModel's current stage
    /// starts out selected.
    /// </summary>
    private void CreateHistogramStages()
    {
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BayerBlackSubtract, "After Bayer Black Subtract", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BayerDemosaic, "After Bayer Quick Demosaic", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.Clarity2012, "After Clarity 2012", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.ColorManagement, "After Color Management", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.CreateBaseProxy, "After Create Base Proxy", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.ChromaticAberration, "After Chromatic Aberration", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.LensLightFalloff, "After Lens Light Falloff", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.LocalToneMapping, "After Local Tone Mapping", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.NoiseReduction, "After Noise Reduction", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.Sharpening, "After Sharpening", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.Tetrahedral, "After Tetrahedral", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.ColorManagement, "After Color Management", OnHistogramStageSelected));

      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeFilmCurve, "Before Film Curve", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeSaturation, "Before Saturation", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeGamma, "Before Gamma", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeContrast, "Before Contrast", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeBrightness, "Before Brightness", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeLevels, "Before Levels", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeClamp, "Before Clamp", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeCurves, "Before Curves", OnHistogramStageSelected));
      _histogramStages.Add(new HistogramStageItem(HistogramStage.BeforeColorBalance, "Before Color Balance", OnHistogramStageSelected));

      foreach (var item in _histogramStages)
      {
        item.IsSelected = item.Stage == ImageViewModel.HistogramStage;
      }
    }
    
    /// <summary>
    /// Marks as selected the items whose stage matches the chosen one, then passes that stage to
    /// ImageViewModel.
    /// </summary>
    private void OnHistogramStageSelected(HistogramStageItem selectedItem)
    {
      Logger.LogDebug("SIL: Check this!!!");
      foreach (var item in _histogramStages)
      {
        item.IsSelected = item.Stage == selectedItem.Stage;
      }
      
      ImageViewModel.HistogramStage =  selectedItem.Stage;
    }

    #endregion

    #region Histogram

    /// <summary>
    /// Puts the stage name into the histogram title and announces the change.
    /// </summary>
    private void OnHistogramStageChanged(HistogramStage stage)
    {
      HistogramTitle = $"{Strings.Lookup("Generic", "Histogram")} - {stage}";
      NotifyOfPropertyChange(() => HistogramTitle);
    }
    #endregion
    #region UI state property interface
    /// <summary>
    /// These switches read and write the UI configuration event group instead of local fields, so
    /// the value lives in the group.
    /// </summary>
    public bool ShowSidePanel
    {
      get
      {
        return _uiConfigurationEventGroup.ShowImageInformation.Data;
      }
      set
      {
        _uiConfigurationEventGroup.ShowImageInformation.Data = value;
        NotifyOfPropertyChange(() => ShowSidePanel);
      }
    }

    /// <summary>
    /// Also passes the switch to the adjustment panel directly. A change that arrives through the
    /// event group instead only raises the notification, in HandleDataEvent.
    /// </summary>
    public bool ShowAdvancedSettings
    {
      get
      {
        return _uiConfigurationEventGroup.ShowAdvancedAdjustments.Data;
      }
      set
      {
        _uiConfigurationEventGroup.ShowAdvancedAdjustments.Data = value;
        AdjustmentControls.ShowAdvancedSettings = value;
        NotifyOfPropertyChange(() => ShowAdvancedSettings);
      }
    }

    public bool ShowAllFilmCurves
    {
      get
      {
        return _uiConfigurationEventGroup.ShowAllFilmCurves.Data;
      }
      set
      {
        _uiConfigurationEventGroup.ShowAllFilmCurves.Data = value;
        NotifyOfPropertyChange(() => ShowAllFilmCurves);
      }
    }
    #endregion

    #region Binding properties

    public ImagesPanelViewModel ImagesPanelViewModel { get; set; }
    public ImageViewModel ImageViewModel { get; set; }

    /// <summary>
    /// A new image is handed to ImageViewModel first, because Preview and GetPreviewImageFormat
    /// read its thumbnail. The metadata rows are then rebuilt, the image view's items are cleared,
    /// and an open metadata dump window follows the new file. Null is ignored, and setting the same
    /// image does nothing because Set returns false.
    /// </summary>
    public ImageFile Image
    {
      get { return _image; }
      set
      {
        if (value == null) return;

        if (Set(ref _image, value))
        {
          ImageViewModel.Image = value;
          NotifyOfPropertyChange(() => Preview);
          GetPreviewImageFormat();
          GetMetadata();
          ImageViewModel.OnRemoveAll();
          
          if (_dumpMetaDataViewModel.IsActive)
          {
            _dumpMetaDataViewModel.FileName = _image.ImageData.AbsoluteRawPath;
          }
        }
      }
    }

    public double ImagesPanelHeight
    {
      get { return _imagesPanelHeight; }
      set { Set(ref _imagesPanelHeight, value); }
    }

    public SettingsViewModel AdjustmentControls { get; private set; }
    public ProcessFileSettingsViewModel FileSettingsControls { get; private set; }

    /// <summary>
    /// Read from ImageViewModel, so the binding only refreshes when a change is announced, as the
    /// Image setter and the orientation case do.
    /// </summary>
    public BitmapSource Preview => ImageViewModel.ImageThumbnail;
    public double PreviewWidth { get; set; }
    public double PreviewHeight { get; set; }
    public double PreviewX { get; set; }
    public double PreviewY { get; set; }
    public double PreviewWidth1 { get; set; }
    public double PreviewHeight1 { get; set; }
    public double PreviewX1 { get; set; }
    public double PreviewY1 { get; set; }

    /// <summary>
    /// True when the crop covers less than the whole image. UpdatePreview sets it, and dragging
    /// needs it.
    /// </summary>
    public bool ShowPreview { get; set; }

    public double ImageWidth => ImageViewModel.ImageWidth;
    public double ImageHeight => ImageViewModel.ImageHeight;

    /// <summary>
    /// Fallback preview size, used until GetPreviewImageFormat reads the resources.
    /// </summary>
    public double ActualHeightPreview { get; set; } = 240;
    public double ActualWidthPreview { get; set; } = 320;

    public ObservableCollection<MetaDataItem> ImageMetadataItems { get; set; } = new ObservableCollection<MetaDataItem>();
    public ObservableCollection<MetaDataItem> CameraMetadataItems { get; set; } = new ObservableCollection<MetaDataItem>();
    public ObservableCollection<string> ColorProfileList { get; set; } = new ObservableCollection<string>();
    public string ColorProfileTitle { get; set; } = Strings.Lookup("Generic", "Color Profile");
    public ObservableCollection<string> FilmCurveList { get; set; } = new ObservableCollection<string>();
    public string FilmCurveTitle { get; set; } = Strings.Lookup("Generic", "Film Curve");
    public string UseExternalGeometricCalibrationTitle { get; set; } = Strings.Lookup("Generic", "Apply External Geometric Calibration");
    public string HistogramTitle { get; set; } = Strings.Lookup("Generic", "Histogram");
    public string PreviewTitle { get; set; } = Strings.Lookup("Generic", "Preview");
    public string ImageInfoTitle { get; set; } = Strings.Lookup("Generic", "Image Info");
    public string CameraInfoTitle { get; set; } = Strings.Lookup("Generic", "Camera Info");
    public string NoPreviewText { get; set; } = Strings.Lookup("Generic", "Preview is not available");

    public string ProfileTitle { get; set; } =
      Strings.Lookup("Generic", "External Profiles, Curves and Calibrations");

    public string FileSettingsTitle { get; set; } =
      Strings.Lookup("Generic", "Output File Settings");

    public HistogramViewModel HistogramViewModel { get; set; }

    /// <summary>
    /// The list is built on its first read.
    /// </summary>
    public ObservableCollection<HistogramStageItem> HistogramStages
    {
      get
      {
        if (_histogramStages.Count == 0)
        {
          CreateHistogramStages();
        }
        return _histogramStages;
      }
    }

    public bool IsPreviewAvailable
    {
      get { return _isPreviewAvailable; }
      set { Set(ref _isPreviewAvailable, value); }
    }

    public bool ShowThumbnails
    {
      get
      {
        return _uiConfigurationEventGroup.ImageInfoShowThumbnails.Data;
      }
      set
      {
        _uiConfigurationEventGroup.ImageInfoShowThumbnails.Data = value;
        NotifyOfPropertyChange(nameof(ShowThumbnails));
      }
    }


    /// <summary>
    /// Index into ColorProfileList, where 0 means "None". On a change, the selected profile is
    /// written through SetColorProfile, and ColorProfileExists records whether the file is in the
    /// color profile folder, for the tooltip. "None" always counts as existing. Setting the current
    /// value again does nothing.
    /// </summary>
    public int ColorProfileIndex
    {
      get { return _colorProfileIndex; }
      set
      {
        if (Set(ref _colorProfileIndex, value))
        {
          if (_colorProfileIndex == 0)
          {
            SetColorProfile("");
            ColorProfileExists = true;
            return;
          }

          var name = ColorProfileList[_colorProfileIndex];
          var colorProfileName = ColorProfileTitle2FileName(name);
          SetColorProfile(colorProfileName);
          var path = Path.Combine(((IApplicationContext)Application.Current).ColorProfileFolder, colorProfileName);
          ColorProfileExists = File.Exists(path);
        }
      }
    }

    /// <summary>
    /// A change also refreshes ColorProfileToolTip, which then warns that the file will be ignored.
    /// </summary>
    public bool ColorProfileExists
    {
      get { return _colorProfileExists; }
      set
      {
        if (Set(ref _colorProfileExists, value))
        {
         NotifyOfPropertyChange(() => ColorProfileToolTip);
        }
      }
    }

    public string ColorProfileToolTip
    {
      get
      {
        return ColorProfileExists ? Strings.Lookup("Generic", "Select ICC profile") : Strings.Lookup("Generic", "Select ICC profile.\nThe selected ICC file does not exist\nand will be ignored");
      }
    }

    /// <summary>
    /// Film curve counterpart of ColorProfileIndex. Index 0 clears the curve; any other index
    /// writes the mapped file through SetFilmCurve and records whether that file is in the film
    /// curve folder.
    /// </summary>
    public int FilmCurveIndex
    {
      get { return _filmCurveIndex; }
      set
      {
        if (Set(ref _filmCurveIndex, value))
        {
          if (_filmCurveIndex == 0)
          {
            SetFilmCurve("");
            FilmCurveExists = true;
            return;
          }

          var name = FilmCurveList[_filmCurveIndex];
          var colorProfileName = IccProfileTitle2FileName(name);
          SetFilmCurve(colorProfileName);
          var path = Path.Combine(((IApplicationContext)Application.Current).FilmCurveFolder, colorProfileName);
          FilmCurveExists = File.Exists(path);
        }
      }
    }
    public bool FilmCurveExists
    {
      get { return _filmCurveExists; }
      set
      {
        if (Set(ref _filmCurveExists, value))
        {
          NotifyOfPropertyChange(() => FilmCurveToolTip);
        }
      }
    }

    public string FilmCurveToolTip
    {
      get
      {
        return FilmCurveExists ? Strings.Lookup("Generic", "Select film curve") : Strings.Lookup("Generic", "Select film curve.\nThe selected film curve file does not exist\nand will be ignored");
      }
    }
    #endregion
    #region UI Adjustment interface (recipe specific)


    public bool EnableProfileSection { get; private set; }
    public bool EnableExternalCalibration { get; private set; }
    public bool EnableAdjustmentSection { get; private set; }

    public string UseExternalGeometricCalibrationCheckboxTooltip => Strings.Lookup("Generic", "Select whether to use an external geometric calibration for processing.\nIf checked and there's no matching calibration for the camera, the image won't be processed");
    public string UseExternalGeometricCalibrationButtonTooltip => Strings.Lookup("Generic", "Edit geometric calibrations list");

    /// <summary>
    /// Stored on the recipe rather than in the ConvertConfig, so SetConvertConfig must have set the
    /// recipe first. A change saves the recipe at once, and SaveRecipe switches compensation off in
    /// the config while the flag is on.
    /// </summary>
    public bool UseExternalGeometricCalibration 
    { 
      get 
      { 
          return _processRecipe.UseExternalCalibration;
      } 
      set
      { 
        if(_processRecipe.UseExternalCalibration == value)
          return;

        // Now save value in recipe and trigger processing.
        _processRecipe.UseExternalCalibration = value;
        SaveRecipe();
        NotifyOfPropertyChange(() => UseExternalGeometricCalibration);
      }
    }
    #endregion

    #region Whole Window properties

    /// <summary>
    /// These setters don't raise notifications. For the expanders subscribed in SubscribeToEvents,
    /// the notification comes from the SettingsChangedEvent case in HandleDataEvent.
    /// </summary>
    public bool IsCameraInfoExpanded
    {
      get { return _uiConfigurationEventGroup.IsCameraInfoExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsCameraInfoExpanded.Data = value;
      }
    }

    public bool IsImageInfoExpanded
    {
      get { return _uiConfigurationEventGroup.IsImageInfoExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsImageInfoExpanded.Data = value;
      }
    }

    public bool IsAdjustmentsExpanded
    {
      get { return _uiConfigurationEventGroup.IsAdjustmentsExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsAdjustmentsExpanded.Data = value;
      }
    }

    public bool IsImagePreviewExpanded
    {
      get { return _uiConfigurationEventGroup.IsImagePreviewExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsImagePreviewExpanded.Data = value;
      }
    }

    public bool IsImageHistogramExpanded
    {
      get { return _uiConfigurationEventGroup.IsImageHistogramExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsImageHistogramExpanded.Data = value;
      }
    }

    public bool IsProfileSettingsExpanded
    {
      get { return _uiConfigurationEventGroup.IsProfileSettingsExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsProfileSettingsExpanded.Data = value;
      }
    }

    public bool IsFileSettingsExpanded
    {
      get { return _uiConfigurationEventGroup.IsFileSettingsExpanded.Data; }
      set
      {
        _uiConfigurationEventGroup.IsFileSettingsExpanded.Data = value;
      }
    }


    /// <summary>
    /// This is a way to disable the context menu of the histogram for production mode only
    /// </summary>
    public bool IsHistogramContextMenuEnabled { get; }
    #endregion

    #region Private members
    /// <summary>
    /// Extra height added to the thumbnail item height to give the panel height.
    /// </summary>
    private const double kFixMarginImagesPanel = 30;
    /// <summary>
    /// Both prefixes start with "IxdeVik". The color check uses only the longer prefix, so a color
    /// profile named with just the shorter one keeps it in its title.
    /// </summary>
    private const string kIxdeVikColorProfileFilenamePrefix = "IxdeVikIQ4150MP";
    private const string kIxdeVikFilmCurveFilenamePrefix = "IxdeVik";

    public double _imagesPanelHeight;

    /// <summary>
    /// The owner sets this, and SaveRecipe hands it the updated recipe. While it is null, changes
    /// are not passed on.
    /// </summary>
    public Action<ProcessRecipe> OnUpdateRecipe; // The next step is to update the recipe with the updates

    private DataEventDispatcher _dataEventDispatcher;

    // All info that is needed to Process the current image
    private ProcessRecipe _processRecipe;
    /// <summary>
    /// Working config that HandleDataEvent edits; _originalConvertConfig is the baseline that
    /// Cancel restores.
    /// </summary>
    private ConvertConfig _convertConfig;
    private ConvertConfig _originalConvertConfig;

    private ImageFile _image;

    #region All EventGroups for bindings
    private readonly UiConfigurationEventGroup _uiConfigurationEventGroup;
    #endregion

    /// <summary>
    /// Per-point gains from the latest pick, cleared and refilled on each point list change.
    /// </summary>
    private readonly List<(float gainRed, float gainGreen, float gainBlue)> _wbGain = new ();
    /// <summary>
    /// File name of the image the white balance points were picked on; RemovePicker compares
    /// against it.
    /// </summary>
    private string _wbImageId = "";

    private readonly ObservableCollection<HistogramStageItem> _histogramStages = new();

    private bool _isPreviewAvailable;
    private readonly AdjustmentsEventGroup _adjustmentsEventGroup;
    private SettingsSectionViewModel _recipeSections;
    private readonly PreviewGenerator _previewGenerator;
    private readonly ImageFileManager _imageFileManager;
    private readonly ProjectManager _projectManager;
    private IWindowManager _windowManager;
    private readonly CalibrationEditorWindowViewModel _calibrationEditorWindowViewModel;
    private int _colorProfileIndex;
    private int _filmCurveIndex;
    private DumpMetaDataViewModel _dumpMetaDataViewModel;
    private Image _previewImage;
    private bool _isPreviewMouseDown;
    private WindowsPoint _previewMouseDownPosition = new WindowsPoint(0, 0);

    /// <summary>
    /// Crop captured at mouse-down; drags are offset from it, and double-clicks take its size.
    /// </summary>
    private System.Drawing.Rectangle _cropBeforeDrag;
    private bool _colorProfileExists= true;
    private bool _filmCurveExists= true;
    /// <summary>
    /// Title-to-file maps for color profiles and film curves, rebuilt on each read of their folder.
    /// </summary>
    private readonly Dictionary<string, string> _colorProfileTitle2FileName = new();
    private readonly Dictionary<string, string> _iccProfileTitle2FileName = new();

    /// <summary>
    /// MinValue means no first click is pending.
    /// </summary>
    private DateTime _lastClickTime = DateTime.MinValue;
    private WindowsPoint _lastClickPosition;

    private bool _enableMultipleRecipes;

    private Action _onNoImages;
    private LevelsViewModel _levelsViewModel;
    /// <summary>
    /// The last histogram passed to UpdateHistogram, reused when normalizing is toggled and as the
    /// fallback for the levels panel.
    /// </summary>
    private Histogram _latestDisplayedHistogram;

    #endregion
  }
}

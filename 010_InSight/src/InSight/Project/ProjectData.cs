/*
 * Keeps the project's image list in an Entity Framework Core database and reports every change to
 * ProjectManager, which forwards it as UI-thread events. All database work goes through
 * PerformOnDatabase, which runs an action on the single context under a lock shared by all
 * instances, saves immediately, and logs failures instead of throwing, so failed calls fall back
 * to default results. Image paths are stored relative to the newest recorded database path and
 * turned back into absolute paths when images are read. New images are built in parallel by
 * ImageDataFactory and then added in one batch. Removing and clearing images set
 * _hasImagesBeenRemoved, so the next batch add saves pending changes first.
 */
using System.IO;
using System.Collections.Concurrent;
using System.Collections.Generic;
using InSight.Database;
using Microsoft.EntityFrameworkCore;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Caliburn.Micro;

namespace InSight.Project
{
    class ProjectData
    {
        /// <summary>
        /// Static, so every ProjectData instance serializes its context access on the same monitor.
        /// </summary>
        private static readonly object _projectDbLock = new object();

        private ProjectManager _projectManager;
        private readonly ImageDataFactory _imageDataFactory;
        private ProjectDataDbContextFactory _projectDataDbContextFactory;
        /// <summary>
        /// The one context used for the object's lifetime; it is touched only under _projectDbLock.
        /// </summary>
        private ProjectDataDbContext _dbContext;
        /// <summary>
        /// Set by TryRemoveImage, TryRemoveImages and Clear. TryAddImages saves pending changes
        /// when this is set and changes exist, then resets it.
        /// </summary>
        private bool _hasImagesBeenRemoved = false;
        /// <summary>
        /// Empty means the path has not been resolved yet; GetDbPath keeps retrying until it finds
        /// one.
        /// </summary>
        private string _dbPathCache = string.Empty;

        public ProjectData(ProjectManager projectManager, bool enableImageRemoval)
        {
            _projectManager = projectManager;
            EnableImageRemoval = enableImageRemoval;
            _imageDataFactory = new ImageDataFactory();
            _projectDataDbContextFactory = new ProjectDataDbContextFactory();

            // The application's current project path serves both as the argument to the context
            // factory and as the database path recorded below.
            var projectPath = (Application.Current as IApplicationContext).CurrentProject;
            lock (_projectDbLock)
            {
                _dbContext = _projectDataDbContextFactory.CreateDbContext(new string[1] { projectPath });
            }

            // Must come after context creation, since it writes through _dbContext. It must also
            // come before any relative-path work, because GetDbPath reads the newest entry this
            // adds.
            UpdateDatabasePath(projectPath);

            // Disposes and deletes every image row already stored, then raises the clear event.
            Clear();
        }

        public bool EnableImageRemoval { get; }

        private void UpdateDatabasePath(string path)
        {
            PerformOnDatabase("UpdateDatabasePath",
                              (ProjectDataDbContext db) =>
                              {
                                  var currentPath = new DatabasePathContainer()
                                  {
                                      DatabasePath = path,
                                      Created = DateTime.Now
                                  };

                                  // Find looks up by key. Remove-then-add gives an existing entry
                                  // a fresh Created time, and GetDbPath picks the entry with the
                                  // latest Created, so reopening a project at an earlier path
                                  // makes that path current again.
                                  var existingPath = db.DatabasePaths.Find(path);
                                  if (existingPath == null)
                                  {
                                      db.DatabasePaths.Add(currentPath);
                                  }
                                  else
                                  {
                                      db.DatabasePaths.Remove(existingPath);
                                      db.DatabasePaths.Add(currentPath);
                                  }
                              });
        }

        /// <summary>
        /// The ProjectData will submit an the request. It also returns the filtered list of rawPaths
        /// Filtering the rawPaths will remove all images that has already been added. Is done to avoid loading the same image again.
        /// It also returns the list of hidden images, will be used by the ProjectController to unhide the image.
        /// </summary>
        /// <param name="rawPaths"></param>
        /// <param name="showProgress"></param>
        /// <returns>Whether images were added</returns>
        public async Task<bool> TryAddImages(IList<string> rawPaths, bool showProgress = true)
        {
            //If we where removing images, save the db states to remove the images from the Db i.e. GetImages().any() == false;
            if (_dbContext.ChangeTracker.HasChanges() && _hasImagesBeenRemoved == true)
            {
                // Commits removals that are still pending, so the lookup below sees the database
                // without them.
                SaveChangesToDb();
                _hasImagesBeenRemoved = false;
            }

            // With image removal disabled, this returns every path unchanged and no hidden images.
            var rawPathsThatIsntInDb = GetAllPathsThatArentInDb(rawPaths, out var hiddenImages);
            
            if (hiddenImages.Any())
            {
                foreach(var img in hiddenImages)
                {
                    // Re-adding a path that is already in the database only unhides that image.
                    // The change is saved and reported by ImageVisibilityChanged below.
                    img.IsHidden = false;
                }
                // Saves the unhide and announces those images as added, with forceAdd set. This
                // happens before new files are created, so it stands even if creation is later
                // canceled.
                ImageVisibilityChanged(hiddenImages, true);
            }

            if (rawPathsThatIsntInDb.Any())
            {
                // Creation runs off the calling thread. On cancel, every image already created is
                // dropped and nothing new reaches the database.
                var (success, images) = await CreateImageDataAsync(rawPathsThatIsntInDb, showProgress);
                if (success == false)
                {
                    Logger.LogDebug("ProjectData: TryAddImages failed or canceled");
                    return false; //do not continue. Failed or canceled
                }

                int added = 0;
                // added counts ImageData entries in Added state right after AddRange, before
                // PerformOnDatabase saves them.
                PerformOnDatabase("TryAddImages",
                                  (ProjectDataDbContext db) =>
                                  {
                                      db.Images.AddRange(images);
                                      added = db.ChangeTracker
                                                .Entries()
                                                .Where(e => e.Entity is ImageData)
                                                .Count(e => e.State == EntityState.Added);
                                  },
                                  true);

                List<ImageData> addedImageData = new List<ImageData>();
                foreach (var image in images)
                {
                    addedImageData.Add(image);
                }
                // Listeners get a plain List copy of the bag; ConcurrentBag order is not the input
                // order.
                _projectManager.OnImagesAdded(this, addedImageData);

                Logger.LogDebug($"{added} images added");
            }
            // Also true when every path was already present, so nothing new was created.
            return true;
        }

        /// <summary>
        /// Will also save changes to db if there has been changes. i.e. removed images
        /// </summary>
        /// <param name="hiddenImages">Outputs list of hidden images. If image visibility property is false, it will be added if not already there</param>
        /// <returns>List of paths that need to be loaded</returns>
        private List<string> GetAllPathsThatArentInDb(IList<string> rawPaths, out List<ImageData> hiddenImages)
        {
            hiddenImages = new List<ImageData>();

            // Matching compares relative paths as exact strings against every stored image,
            // visible or hidden, so an already visible image is silently skipped. For example,
            // with a.iiq stored visible and b.iiq stored hidden, input a, b, c returns only c and
            // outputs b as hidden.
            if (EnableImageRemoval)
            {
                //should only check if images are not in db when image removal is enabled,
                //checking isnt necessary when it doesnt matter either of the images happens to be in db already.

                var imagesCurrentlyInDb = GetImages(onlyVisible: false);
                // An empty database cannot match anything, so the input is returned as a fresh
                // list.
                if (imagesCurrentlyInDb.Any())
                {
                    var notInDb = new List<string>();

                    foreach (var loopRawPath in rawPaths)
                    {
                        var relativeRawPath = GetRelativePathToDatabase(loopRawPath);
                        var imageFromDb = imagesCurrentlyInDb.FirstOrDefault(i => i.RelativeRawPath == relativeRawPath);

                        if (imageFromDb == null)
                        {
                            notInDb.Add(loopRawPath);
                        }
                        else
                        {
                            if (imageFromDb.IsHidden)
                            {
                                hiddenImages.Add(imageFromDb);
                            }
                        }
                    }

                    return notInDb;
                }
            }

            //return as is
            return rawPaths.ToList();
        }

        /// <summary>
        /// Returns (not canceled, created images). The flag is false only when the user canceled,
        /// not when single files fail.
        /// </summary>
        private async Task<Tuple<bool, ConcurrentBag<ImageData>>> CreateImageDataAsync(IList<string> rawPaths, bool showProgress)
        {
            var cancel = false;
            ICancelableProgressBar progress = null;

            if (showProgress)
            {
                // The progress bar's cancel callback sets the captured flag that the parallel loop
                // reads.
                progress = UiMain.UiProgressBar.ProgressBar.Create(Strings.Lookup("Generic", "Add Images"), () => { cancel = true; });
                // SetMax is queued to the UI thread without waiting, so it may run after the first
                // increments.
                Caliburn.Micro.Execute.BeginOnUIThread(() => { progress.SetMax(rawPaths.Count); });
            }
            var images = new ConcurrentBag<ImageData>();
            await Task.Run(() =>
            {
                // Iterations add from several threads, which is why images is a ConcurrentBag.
                Parallel.ForEach(rawPaths, rawPath =>
                {
                    try
                    {
                        // Cancellation is checked only when an iteration starts; iterations
                        // already running still finish and add their image.
                        if (cancel)
                            return;

                        // A path the factory rejects is skipped; its error message is not used
                        // here.
                        if (!_imageDataFactory.TryCreateImageData(rawPath, out var newImageData, out var errorMessage))
                            return;

                        // The database stores RelativeRawPath, and GetImages rebuilds the absolute
                        // path from it.
                        newImageData.RelativeRawPath = GetRelativePathToDatabase(newImageData.AbsoluteRawPath);
                        // The lambda receives projectData as a parameter instead of capturing
                        // this, and routes the image's property changes to
                        // OnImageDataPropertyChanged.
                        EngineUtils.WeakEventHandler.PropertyChanged<ImageData, ProjectData>(newImageData, this,
                            (image, projectData, args) => projectData.OnImageDataPropertyChanged(image, args));
                        images.Add(newImageData);

                        progress?.IncrementProgress();
                    }
                    catch (Exception e)
                    {
                        // One bad file is logged and counted as progress; the rest of the batch
                        // continues.
                        Logger.LogWarning("Error creating image " + rawPath + ". Exception: " + e.Message);

                        progress?.IncrementProgress();
                    }
                });
                return images;
            });
            // Closed whether or not the user canceled.
            progress?.Close();

            return new Tuple<bool, ConcurrentBag<ImageData>>(!cancel, images);
        }

        /// <summary>
        /// Only IsProcessed and Quality changes trigger a save. PerformOnDatabase with a null
        /// action just saves whatever the context tracks, under the lock. Other property changes
        /// stay pending until the next save.
        /// </summary>
        private void OnImageDataPropertyChanged(ImageData image, PropertyChangedEventArgs args)
        {
            switch (args.PropertyName)
            {
                case nameof(ImageData.IsProcessed):
                case nameof(ImageData.Quality):
                    //we dont need to update the UI on these updates. Just save the state to db
                    PerformOnDatabase("ImageData.PropertyChanged", null);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// The ProjectData will not request the image removal to be added because the factory will.
        /// It also returns the filtered list of rawPaths.
        /// Filtering the rawPaths will remove all images that has already been added. Is done to avoid loading the same image again.
        /// </summary>
        /// <param name="rawPath"></param>
        /// <param name="imageList">Dictionary to add the image to (Probably TilViewModel.ImageDataDict), use default to add to db.</param>
        /// <returns>Whether image was added</returns>
        public bool TryAddImage(string rawPath, ConcurrentDictionary<string, ImageData> imageList = null)
        {
            // Factory failures are shown in an error popup, unlike the batch path, which skips
            // them quietly.
            if (false == _imageDataFactory.TryCreateImageData(rawPath, out var imageData, out var errorMessage))
            {
                PopupMessage.Show(MessageType.Error, Strings.Lookup("Message.Title", "Error"), errorMessage);
                return false;
            }

            imageData.RelativeRawPath = GetRelativePathToDatabase(imageData.AbsoluteRawPath);

            // With a dictionary supplied, the image goes into the caller's dictionary, keyed by
            // rawPath; without one, it is inserted into the database.
            if (imageList != null) //default to save to db
            {
                bool imageExist = false;
                PerformOnDatabase("TryAddImage.FindImageInDb",
                                  (ProjectDataDbContext db) =>
                                  {
                                      // An image already in the database counts as success and is
                                      // not put into the dictionary.
                                      imageExist = db.Images.Contains(imageData);
                                  });

                if (imageExist)
                {
                    Logger.LogDebug("ProjectData: " + rawPath + " already DB. will load from Db");
                    return true;
                }

                //should not find item in dict.
                if (imageList.TryAdd(rawPath, imageData) == false)
                {
                    return true; //If clear it wont make it into the list but exist. So will assume that its good
                }
            }
            else
            {
                bool success = false;
                PerformOnDatabase("TryAddImage",
                                  (ProjectDataDbContext db) =>
                                  {
                                      var newImage = db.Images.Add(imageData);
                                      // The change event is raised inside the database action, so
                                      // it runs while _projectDbLock is held and before
                                      // SaveChanges commits the row.
                                      if (newImage.State == EntityState.Added)
                                      {
                                          _projectManager.OnImagesChanged(this, addedOrRemovedImages: true);
                                          success = true;
                                      }
                                  },
                                  true);
                if (success == true)
                    return true;
            }

            errorMessage = "Failed adding " + rawPath + " to dict, item already exist";
            Logger.LogDebug("ProjectData: " + errorMessage);
            return false;
        }

        public bool TryRemoveImage(ImageData imageData)
        {
            // Marks pending removals for TryAddImages, even if the removal below fails.
            _hasImagesBeenRemoved = true;
            bool result = false;
            PerformOnDatabase("TryRemoveImage",
                              (ProjectDataDbContext db) =>
                              {
                                  // The image is disposed before it is detached from the context,
                                  // and it stays disposed even if Remove does not mark it Deleted.
                                  imageData.Dispose();
                                  var changeStatus = db.Images.Remove(imageData);
                                  result = changeStatus.State == EntityState.Deleted;

                                  if (result)
                                  {
                                      // The removal event is raised inside the locked action,
                                      // before SaveChanges runs.
                                      _projectManager.OnImagesRemoved(this, [imageData]);
                                  }
                              },
                              true);
            return result;
        }

        public void AddImagesFromDb()
        {
            // Only raises ImagesChangedEvent so listeners reload; nothing is read here.
            _projectManager.OnImagesChanged(this, true);
        }

        public void SaveChangesToDb()
        {
            bool saveChanges = false;
            // Checking and saving under the same lock keeps another thread's changes from slipping
            // in between the check and SaveChanges.
            lock (_projectDbLock)
            {
                saveChanges = _dbContext.ChangeTracker.HasChanges(); 
                if (saveChanges)
                    _dbContext.SaveChanges();
            }

            // ImageContentChangedEvent fires outside the lock, and only if something was written.
            if (saveChanges)
                _projectManager.OnImagesChanged(this, false);
        }


        /// <summary>
        /// When removing images, save the Db state to remove the images from the Db i.e. GetImages().any() == false;
        /// </summary>
        /// <returns></returns>
        public bool TryRemoveImages(List<ImageData> imageDatas)
        {
            _hasImagesBeenRemoved = true;
            int removedCount = 0;
            PerformOnDatabase("TryRemoveImages",
                              (ProjectDataDbContext db) =>
                              {
                                  foreach (var imageData in imageDatas)
                                  {
                                      // An image counts only if the context marks it Deleted;
                                      // every image in the list is disposed regardless.
                                      var changeStatus = db.Images.Remove(imageData);
                                      if (changeStatus.State == EntityState.Deleted)
                                          removedCount++;

                                      imageData.Dispose();
                                  }
                              },
                              true);
            
            if (removedCount > 0)
            {
                // Listeners receive the whole requested list even when only some were deleted. For
                // example, with 3 requested and 1 deleted, all 3 are passed on and the method
                // returns true.
                _projectManager.OnImagesRemoved(this, imageDatas);
                return true;
            }
            
            // Reached only when nothing was removed, so removedCount here is always 0.
            Logger.LogDebug($"Removed {removedCount} images out of {imageDatas.Count} requested");
            return false;
        }

        //ImageData is a child to ProjectData which hold the db context that we might use later.
        //We should therfore not have child that use the context after the parent is out of scope.
        public void Clear()
        {
            _hasImagesBeenRemoved = true;
            PerformOnDatabase("Clear",
                              (ProjectDataDbContext db) =>
                              {
                                  // ToList copies the rows first, so removing from the set does
                                  // not disturb the enumeration.
                                  foreach (var imageData in db.Images.ToList())
                                  {
                                      imageData.Dispose();
                                      
                                      db.Images.Remove(imageData);
                                  }
                              },
                              true);

            // Raised even if the database step failed, because PerformOnDatabase swallows errors.
            _projectManager.OnImagesClear(this);
        }

        public void ImageVisibilityChanged(List<ImageData> images, bool isVisible)
        {
            // Saves pending IsHidden changes first, so the database matches what listeners are
            // told. Becoming visible is announced as an add with forceAdd true; hiding is
            // announced as a removal.
            SaveChangesToDb();
            if (isVisible)
            {
                _projectManager.OnImagesAdded(this, images, true);
            }
            else
            {
                _projectManager.OnImagesRemoved(this, images);
            }
        }

        public IList<ImageData> GetImages(bool onlyVisible = true)
        {
            List<ImageData> images = null;
            PerformOnDatabase("GetImages",
                              (ProjectDataDbContext db) =>
                              {
                                  // Include eager-loads MetaData so it is available after the lock
                                  // is released.
                                  images = db.Images.Include(i => i.MetaData).ToList();
                              });

            // null signals a failed database read; callers get null, not an empty list.
            if (images == null)
            {
                return images;
            }

            foreach (var img in images)
            {
                // Absolute paths are rebuilt on each read because only the relative path is
                // stored. For example, database path C:\proj and relative path ..\raw\a.iiq give
                // C:\proj\..\raw\a.iiq, which Path.GetFullPath compacts to C:\raw\a.iiq.
                img.AbsoluteRawPath = GetFullPath(img.RelativeRawPath);
                img.AbsoluteRawPathCompact = Path.GetFullPath(img.AbsoluteRawPath);
            }

            if (onlyVisible)
            {
                // Hidden images are filtered out in memory, after the full query.
                images = images.FindAll(img => img.IsHidden == false).ToList();
            }

            return images;
        }

        /// <summary>
        /// The count runs in the database query; 0 is returned both for an empty project and for a
        /// failed query.
        /// </summary>
        public int GetImagesCount(bool onlyVisible = true)
        {
            int count = 0;
            if (onlyVisible)
            {
                PerformOnDatabase("GetImagesCount",
                                  (ProjectDataDbContext db) =>
                                  {
                                      count = db.Images.Count(i => i.IsHidden == false);
                                  });
            }
            else
            {
                PerformOnDatabase("GetImagesCount",
                                  (ProjectDataDbContext db) =>
                                  {
                                      count = db.Images.Count();
                                  });
            }

            return count;
        }

        /// <summary>
        /// Makes a path relative to the database path; for example, C:\proj\raw\a.iiq against
        /// C:\proj gives raw\a.iiq, while a path on another drive comes back absolute. Empty input
        /// or an exception returns the input unchanged.
        /// </summary>
        private string GetRelativePathToDatabase(string path)
        {
            try
            {
                if (path != "")
                {
                    return Path.GetRelativePath(GetDbPath(), path);
                }
            }
            catch (Exception ex)
            {
                Logger.LogDebug("PreviewsManager: failed getting relative paths. " + path + ", error: " + ex.Message);
            }
            return path;
        }

        /// <summary>
        /// Inverse of GetRelativePathToDatabase: absolute paths and empty strings pass through, and
        /// anything else is combined with the database path.
        /// </summary>
        private string GetFullPath(string filePath)
        {
            bool IsFullyQualifiedAndRooted(string path)
            {
                // Both checks are needed. A rooted but not fully qualified path such as \raw\a.iiq
                // counts as relative and gets combined.
                return Path.IsPathFullyQualified(path) && Path.IsPathRooted(path);
            }

            if (IsFullyQualifiedAndRooted(filePath) || filePath == "")
                return filePath;
            return Path.Combine(GetDbPath(), filePath);
        }

        /// <summary>
        /// Runs the action under _projectDbLock, then always calls SaveChanges, even when the
        /// action is null. Any exception from either step is logged with the title and project path
        /// and then swallowed, so callers keep whatever values their lambda set before the failure.
        /// </summary>
        private void PerformOnDatabase(string actionTitle, Action<ProjectDataDbContext> action, bool measureTime = false)
        {
            var timeMeasume = new Stopwatch();
            // Read only for the error message.
            var projectPath = (Application.Current as IApplicationContext).CurrentProject;
            try
            {
                lock (_projectDbLock)
                {
                    if (measureTime) timeMeasume.Start();
                    {
                        action?.Invoke(_dbContext);
                    }

                    _dbContext.SaveChanges();
                    if (measureTime) timeMeasume.Stop();
                }
            }
            catch (Exception e)
            {
                //we should be able to continue even though we failed the db.
                Logger.LogError($"ProjectData: failed interaction with database for {actionTitle} at {projectPath}. {e.Message}");
            }
        }

        public string GetDbPath()
        {
            if (_dbPathCache == string.Empty)
            {
                string path = "";
                PerformOnDatabase("GetDbPath",
                                  (ProjectDataDbContext db) =>
                                  {
                                      if (db.DatabasePaths.Any() == false)
                                      {
                                          Logger.LogError("ProjectData: Db Path missing!");
                                          return;
                                      }
                                      // The entry with the latest Created time wins;
                                      // UpdateDatabasePath refreshes that time for the current
                                      // project path.
                                      path = db.DatabasePaths.OrderBy(p => p.Created).Last().DatabasePath;
                                  });

                // If no path was found, the cache stays empty and the next call queries again.
                _dbPathCache = path;
            }

            return _dbPathCache;
        }

        /// <summary>
        /// Queries and rebuilds all images on each access; each serial number of a visible image
        /// appears once in the result.
        /// </summary>
        public List<string> CameraSerialNumbers => GetImages(onlyVisible: true).Select(img => img.CameraSerialNo).Distinct().ToList();

    }
}

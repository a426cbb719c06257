/*
 * Works through a queue of image files and produces one preview at a time. Setting ImageList fills
 * the queue and may start the chain. StartNextPreview takes the head image. It either loads a JPEG
 * already saved in a Previews folder beside the raw file or asks ProcessManager to render one.
 * OnCompletion sets the thumbnail, removes the image from the queue and calls StartNextPreview
 * again. The queue is touched from the caller's thread and from task-pool callbacks, so its reads
 * and writes are guarded by a lock on the list itself.
 */
using InSight.ImageFiles;
using InSight.Process;
using InSight.Project;
using InSight.UiStatusBar;
using P1.ImageSdk;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using System.IO;
using System.Text;
using System.Windows.Media.Imaging;
using BitmapImage = System.Windows.Media.Imaging.BitmapImage;

namespace InSight.Preview;

internal class PreviewGenerator {
    public PreviewGenerator(ProcessManager processManager) {
        _processManager = processManager;
    }

    /// <summary>
    /// Moves the given images to the front in their list order, by walking the list backwards and
    /// pushing each to the front. With queue [A, B, C] and list [C, B], B goes first to give [B, A,
    /// C], then C gives [C, B, A]. Images not yet queued are simply added, since Remove finds
    /// nothing.
    /// </summary>
    public void Prioritize(List<ImageFile> imageList) {
        lock (_queue) {
            for (int index = imageList.Count - 1; index >= 0; index--) {
                ImageFile imageFile = imageList[index];
                _queue.Remove(imageFile);
                _queue.AddFirst(imageFile);
            }
        }
    }

    /// <summary>
    /// While a project is being processed nothing starts. Otherwise setting IsRunning fires
    /// StatusEvent, and the first preview is begun.
    /// </summary>
    public void Start() {
        if (_processManager.ProcessingProjectInProgress) {
            Logger.LogDebug("Preview Generator NOT Started, processing in progress");
        } else {
            Logger.LogDebug("Preview Generator Started");
            IsRunning = true;

            StartNextPreview();
        }
    }

    /// <summary>
    /// Only clears the flag. A render already submitted still reaches OnCompletion, but
    /// StartNextPreview then returns at once, so the queue stops advancing.
    /// </summary>
    public void Stop() {
        Logger.LogDebug("Preview Generator Stopped");
        IsRunning = false;
    }

    /// <summary>
    /// Peeks at the head without removing it. The image leaves the queue only in OnCompletion or on
    /// a failed start, so a rejected start retries the same image.
    /// </summary>
    private void StartNextPreview() {
        if (!IsRunning) {
            return;
        }

        ImageFile? imageFile = null;

        lock (_queue) {
            if (_queue.Count > 0) {
                imageFile = _queue.First();
            }
        }

        if (imageFile != null) {
            BitmapImage? preview = GetSavedPreview(imageFile);

            if (preview != null) {

                // Freezing lets the bitmap be used from the task-pool thread that runs
                // OnCompletion.
                preview.Freeze();

                Task.Run(() => {
                    OnCompletion(preview, imageFile);
                });
            } else {
                ProcessManager.ProcessResult result;
                // The callback hands the rendered bitmap to OnCompletion for this same image.
                lock (_processManager) {
                    result = _processManager.ProcessToPreview(imageFile.ImageData.AbsoluteRawPath, _convertConfig, (System.Windows.Media.Imaging.BitmapSource source) => {
                        OnCompletion(source, imageFile);
                    });
                }

                switch (result) {
                    case ProcessManager.ProcessResult.Started:
                        break;
                    case ProcessManager.ProcessResult.Rejected:
                        Logger.LogDebug("ProcessManager was busy, so preview generation is postponed");
                        // The queue is left unchanged, and the same head image is tried again
                        // after one second.
                        Task.Delay(1000).ContinueWith((Task task) => {
                            StartNextPreview();
                        });
                        break;
                    case ProcessManager.ProcessResult.Failed:
                        // On a failed start the image is dropped from the queue, and the next
                        // queued image is started.
                        imageFile.ImageData.PreviewState = PreviewState.PreviewCannotBeCreated;
                        lock (_queue) {
                            _queue.Remove(imageFile);
                        }
                        StatusBar.Status("Unable to create preview for " + imageFile.FileName, 10);
                        SendStatusEvent();
                        Task.Run(() => {
                            StartNextPreview();
                        });
                        break;
                }
            }
        }
    }

    /// <summary>
    /// A BitmapImage, which is what GetSavedPreview returns, is only set as the thumbnail. Any
    /// other BitmapSource is also written to disk in the background when GenerateJpegs is on. A
    /// null source marks the image as unable to get a preview. In every case the image then leaves
    /// the queue and the next one is started.
    /// </summary>
    private void OnCompletion(System.Windows.Media.Imaging.BitmapSource? bitmapSource, ImageFile imageFile) {
        if (bitmapSource != null) {
            if (bitmapSource is BitmapImage bitmapImage) {
                imageFile.SetThumbnail(bitmapImage);
            } else {
                imageFile.SetThumbnail(bitmapSource);
                if (_generateJpegs) {
                    Task.Run(() => {
                        SavePreview(imageFile, bitmapSource);
                    });
                }
            }
        } else {
            imageFile.ImageData.PreviewState = PreviewState.PreviewCannotBeCreated;
            StatusBar.Status("Unable to create preview for " + imageFile.FileName, 10);
        }

        lock (_queue) {
            _queue.Remove(imageFile);
        }
        SendStatusEvent();

        StartNextPreview();
    }

    /// <summary>
    /// Maps a raw file to a same-named JPEG in a Previews subfolder beside it; for example
    /// C:\shots\img01.raw becomes C:\shots\Previews\img01.jpg. Returns null when the path has no
    /// directory part, such as a root.
    /// </summary>
    private string? GetPreviewFileName(string fullImagePath) {
        string? directory = Path.GetDirectoryName(fullImagePath);
        string fileName = Path.GetFileNameWithoutExtension(fullImagePath);

        if (directory == null) {
            return null;
        }

        string newPath = Path.Combine(Path.Combine(directory, "Previews"), fileName + ".jpg");
        return newPath;
    }

    /// <summary>
    /// Creates the Previews folder on demand; FileMode.Create overwrites any earlier preview file.
    /// </summary>
    private void SavePreview(ImageFile imageFile, System.Windows.Media.Imaging.BitmapSource? bitmapSource) {
        string saveDirectory = "";
        try {
            if (bitmapSource == null) {
                return;
            }

            string? newPath = GetPreviewFileName(imageFile.ImageData.AbsoluteRawPath);
            if (newPath == null) {
                return;
            }

            saveDirectory = Path.GetDirectoryName(newPath)!;
            if (saveDirectory == null) {
                return;
            }

            Logger.LogDebug("Save preview for " + imageFile.FileName + " to " + newPath);

            if (!Directory.Exists(saveDirectory)) {
                Directory.CreateDirectory(saveDirectory);
            }

            var encoder = new JpegBitmapEncoder();

            encoder.Frames.Add(BitmapFrame.Create(bitmapSource));
            using var stream = new FileStream(newPath, FileMode.Create);
            encoder.Save(stream);
        } catch (UnauthorizedAccessException) {
            // saveDirectory is set before any write, so the handler knows which folder failed.
            // Each folder triggers the popup once per generator, and later failures there stay
            // silent.
            if (!_unauthorizedDirectories.Contains(saveDirectory)) {
                _unauthorizedDirectories.Add(saveDirectory);

                string header = "Saving Previews";

                StringBuilder message = new StringBuilder();
                message.AppendLine("Unable to save previews.");
                message.AppendLine("Unauthorized access to the directory:");
                message.AppendLine();
                PopupMessage.Show(PopupMessage.ButtonType.OK, header, message.ToString() + saveDirectory);
            }
        } catch (Exception e) {
            // Other errors are only logged, and the thumbnail already set is kept.
            Logger.LogWarning("Unable to save preview. Exception: " + e.Message);
        }
    }

    private System.Windows.Media.Imaging.BitmapImage? GetSavedPreview(ImageFile imageFile) {
        try {
            string? path = GetPreviewFileName(imageFile.ImageData.AbsoluteRawPath);
            if (path == null) {
                return null;
            }

            if (!File.Exists(path)) {
                return null;
            }

            BitmapImage bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            // OnLoad reads the whole file during EndInit, so the file is not held open and read
            // errors surface inside this try.
            bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
            bitmapImage.UriSource = new Uri(path);
            bitmapImage.EndInit();
            return bitmapImage;
        } catch (Exception e) {
            Logger.LogWarning("Unable to read preview for " + imageFile.FileName + ". Exception: " + e.Message);
            return null;
        }
    }

    public event Action<bool, int>? StatusEvent;

    /// <summary>
    /// The generator is stopped first so the old chain halts, then the queue is replaced and
    /// restarted only when automatic creation is on.
    /// </summary>
    public List<ImageFile> ImageList {
        set {
            Stop();
            int imageCount = 0;

            lock (_queue) {
                _queue.Clear();
                foreach (ImageFile imageFile in value) {
                    _queue.AddLast(imageFile);
                }
                imageCount = _queue.Count;
            }

            if (imageCount > 0) {
                StatusBar.Status($"{imageCount} Images with no previews", 10);
            }
            SendStatusEvent();

            if (_automaticallyCreatePreviews) {
                Start();
            }
        }
    }

    /// <summary>
    /// StatusEvent fires only when the flag actually changes.
    /// </summary>
    public bool IsRunning {
        get => _isRunning;
        private set {
            if (_isRunning != value) {
                _isRunning = value;
                SendStatusEvent();
            }
        }
    }

    private void SendStatusEvent() {

        int count = 0;
        lock (_queue) {
            count = _queue.Count;
        }

        StatusEvent?.Invoke(IsRunning, count);
    }

    public bool IsDone => _queue.Count == 0;

    public P1.ImageSdk.ConvertConfig ConvertConfig {
        get => _convertConfig;
        set { _convertConfig = value.Clone(); }
    }

    public bool GenerateJpegs {
        get => _generateJpegs;
        set { _generateJpegs = value; }
    }

    /// <summary>
    /// Setting this starts or stops the generator at once, even when the value is unchanged.
    /// </summary>
    public bool AutomaticallyCreatePreviews {
        get => _automaticallyCreatePreviews;
        set {
            _automaticallyCreatePreviews = value;
            if (_automaticallyCreatePreviews) {
                Start();
            } else {
                Stop();
            }
        }
    }

    private bool _isRunning = false;
    private LinkedList<ImageFile> _queue = new();
    private ProcessManager _processManager;
    private ConvertConfig _convertConfig = new();
    private bool _generateJpegs = true;
    private bool _automaticallyCreatePreviews = true;
    private List<string> _unauthorizedDirectories = new();
}

/*
 * Drives a dialog that lists the files a camera offers and copies one of them between the camera
 * and a local file the user picks. Open stores the camera proxy and the direction, clears the
 * message log and builds the list. To build it, the camera's file list is downloaded to a
 * temporary text file, and each line becomes a FileDescriptor plus a display string in FileList at
 * the same index. FileListIndex selects the entry, and OnTransfer hands it to Download or Upload;
 * each asks for a local path, calls the camera and appends a result line to Info. A successful
 * download remembers its path so OnOpenFolder can show it in Explorer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Caliburn.Micro;
using P1.CameraSdk;
using P1WindowsFoundation.UiCommon;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using InSight.Camera;
using InSight.Definitions;
using P1WindowsFoundation.KeyboardManager;
using Screen = Caliburn.Micro.Screen;
using P1WindowsFoundation.UiMessageBox;
using System.Windows.Forms;

namespace InSight.UiMain.UiCamera.Dialogs
{
    /// <summary>
    /// Describes one camera file taken from a line of the file list; Id must be a plain decimal
    /// number to be transferable, and IsWritable is true when the access field contained "W".
    /// </summary>
    public struct FileDescriptor
    {
        public FileDescriptor(string id, string name, string description, bool isWritable)
        {
            Id          = id;
            Name        = name;
            Description = description;
            IsWritable  = isWritable;
        }

        public string Id
        {
            get; set;
        }

        public string Name
        {
            get; set;
        }

        public string Description
        {
            get; set;
        }

        public bool IsWritable
        {
            get; set;
        }
    }

    class CameraFileViewModel : UiWindow
    {
        public enum TransferType
        {
            Download,
            Upload
        }

        /// <summary>
        /// Localized texts are looked up once, when the model is created.
        /// </summary>
        public string CloseText { get; set; } = Strings.Lookup("Generic", "Close");
        public string SelectFileTitle { get; set; } = Strings.Lookup("Generic", "Select file:");
        public string OpenInFolderText { get; set; } = Strings.Lookup("Generic", "Open Folder");

        public BindableCollection<string> FileList { get; } = new BindableCollection<string>();

        /// <summary>
        /// Close refuses to close the window while this is true.
        /// </summary>
        bool _transferInProgress = false;

        /// <summary>
        /// Changed only through EnableTransfer; FileListIndex keeps it false unless the index
        /// points at an existing descriptor.
        /// </summary>
        bool _enableTransfer = false;

        #region attributes

        CameraProxy                   _cameraProxy;
        TransferType                _transferType;

        /// <summary>
        /// Accumulates one line per transfer result; Info exposes its text and Open clears it.
        /// </summary>
        StringBuilder               _infoBuilder          = new StringBuilder();

        /// <summary>
        /// Index of the selected file; set through FileListIndex so that EnableTransfer follows it.
        /// </summary>
        int                         _fileListIndex        = 0;

        /// <summary>
        /// Full local path of the last successful download, or empty after a failed download or a
        /// new Open; drives IsFilePathAvailable and OnOpenFolder.
        /// </summary>
        string                      _lastDownloadedFileName = string.Empty;

        /// <summary>
        /// Filled together with FileList, so the same index selects the same file in both lists.
        /// </summary>
        List<FileDescriptor>        _fileDescriptorList   = new List<FileDescriptor>(); 
        #endregion

        #region constructors
        public CameraFileViewModel(IPreviewKeyboardHandler keyboardHandler) :
            base("CameraFile",  Strings.Lookup("Generic", "Camera Files"),  keyboardHandler)
        {
      
        }
        #endregion

        #region methods

        /// <summary>
        /// The proxy and direction must be stored before Initialize runs, because GetFileList
        /// filters by _transferType and TransferText reads it.
        /// </summary>
        public void Open(IWindowManager windowManager, CameraProxy cameraProxy, TransferType transferType)
        {
            _cameraProxy  = cameraProxy;
            _transferType = transferType;

            ClearInfo();
            _lastDownloadedFileName = string.Empty;

            // The field raises no notification itself, so the view is told here that open-folder
            // is unavailable until a new download succeeds.
            NotifyOfPropertyChange(() => IsFilePathAvailable);

            Initialize();
            windowManager.ShowDialogAsync(this);
        }

        protected override Task OnActivatedAsync(CancellationToken cancellationToken)
        {
            Logger.LogDebug("Camera File Window is active");
            return Task.CompletedTask;
        }

        private void Close()
        {
            // While TransferInProgress is true, the window stays open and a popup explains why.
            if (TransferInProgress)
            {
                PopupMessage.Show(MessageNumber.NoMessageNumber, "File Transfer", "File transfer in progress",null, true);
            }
            else
            {
                TryCloseAsync(); // always ok 
            }
        }

        // BUTTONS
        public void OnTransfer()
        {
            // Guards against a selection outside the list, for example -1, or an index left over
            // after the list shrank.
            if (_fileListIndex >= _fileDescriptorList.Count ||
                _fileListIndex < 0)
            {
                Logger.LogWarning($"Unexpected index out of range {_fileListIndex}");
                return;
            }

            FileDescriptor fd = _fileDescriptorList[_fileListIndex];
            // Any type other than Upload is handled as a download.
            if (_transferType == TransferType.Upload)
            {
                Upload(fd);
            }
            else
            {
                Download(fd);
            }
        }

        public void OnOpenFolder()
        {
            // The file is checked on disk again, since it may have been moved or deleted after the
            // download.
            if (File.Exists(_lastDownloadedFileName))
            {
                OpenFolder(_lastDownloadedFileName);
            }
        }

        public void OnCancel()
        {
            Close();
        }

        private void Initialize()
        {
            GetFileList();
            // TransferText depends on _transferType, which Open has just set.
            NotifyOfPropertyChange(() => TransferText);
        }

        private void GetFileList()
        {
            // Without a camera, the previous list and selection are left untouched.
            if (_cameraProxy == null)
            {
                return;
            }
            // The list is downloaded to a fixed file name in the application's temp folder, the
            // same name on every Open.
            string tempFilePath = Path.Combine(((IApplicationContext)System.Windows.Application.Current).TempFolder, "FileList.txt");
            _fileDescriptorList.Clear();
            FileList.Clear();

            try
            {
                _cameraProxy.Camera.DownloadFile(DownloadFileId.FileList, tempFilePath);
                var sb = new StringBuilder();

                if (File.Exists(tempFilePath))
                {
                    foreach (string lineWithFileId in File.ReadAllLines(tempFilePath))
                    {
                        // A line is expected as Id;access;name;description. For example
                        // "7;RW;a.cfg;Settings" gives Id "7", writable, Name "a.cfg" and list text
                        // "7 - Settings". A description containing ';' yields more than four
                        // fields, so that line is skipped.
                        string[] parts = lineWithFileId.Split(';');

                        if (parts.Length == 4)
                        {
                            try
                            {
                                // && binds tighter than ||, so downloads list every well-formed
                                // line, while uploads list only lines whose access field contains
                                // "W".
                                if (parts[1].Contains("W") && _transferType == TransferType.Upload || _transferType == TransferType.Download)
                                {
                                    FileDescriptor fileDescriptor = new FileDescriptor(parts[0], parts[2], parts[3], parts[1].Contains("W"));
                                    _fileDescriptorList.Add(fileDescriptor);
                                    FileList.Add(fileDescriptor.Id + " - " + fileDescriptor.Description);
                                }
                            }
                            catch (Exception exception)
                            {
                                Logger.LogWarning("Unable to interpret fileId: " + lineWithFileId + ". Exception: " + exception.Message);
                            }
                        }
                        else
                        {
                            Logger.LogWarning("Unable to interpret fileId: " + lineWithFileId);
                        }

                        sb.AppendLine(lineWithFileId);
                        Logger.LogDebug(lineWithFileId);
                    }
                }
            }
            catch (Exception e)
            {
                // A failure part way through keeps the entries read before it, and a popup reports
                // the problem.
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Camera", "Unable to obtain file list",null, true);
                Logger.LogWarning("Exception: " + e.Message);
            }

            // Reset to the first entry even after a failure; with an empty list, this leaves
            // EnableTransfer false.
            FileListIndex = 0;
        }

        private void Download(FileDescriptor fileDescriptor)
        {
            string fileName  = "";
            bool   isSuccess = false;

            try
            {
                // The camera's file name is offered as the default name in the save dialog.
                string name = fileDescriptor.Name??"";

                using (SaveFileDialog saveFileDialog = new SaveFileDialog())
                {
                    saveFileDialog.FileName   = name;
                    saveFileDialog.Title      = Strings.Lookup("Generic", "Download");

                    if (saveFileDialog.ShowDialog() != DialogResult.OK)
                    {
                        // Cancelling the dialog ends the download with no result line and leaves
                        // the remembered path unchanged.
                        return;
                    }

                    fileName = saveFileDialog.FileName;
                }

                // Only an Id that round-trips exactly is cast to a camera file id. "12" passes,
                // while "012" or " 12" parse to 12 but print as "12" and fail, so they are
                // reported as failed without calling the camera.
                if (int.TryParse(fileDescriptor.Id, out int intFileDescriptorId) && 
                    intFileDescriptorId.ToString() == fileDescriptor.Id)
                {
                    // Success means the call returned without throwing; any exception is logged
                    // and reported as a failure.
                    _cameraProxy.Camera.DownloadFile((DownloadFileId) intFileDescriptorId, fileName);
                    isSuccess = true;
                }
            }
            catch (Exception exception)
            {
                Logger.LogWarning("Could not download file. " + exception.Message);
            }

            string result;
            if (isSuccess)
            {
                result = Strings.Lookup("Camera", "successfully downloaded to");
                _lastDownloadedFileName = fileName;
            }
            else
            {
                result = Strings.Lookup("Camera", "failed to download to");
                _lastDownloadedFileName = string.Empty;
            }

            string info = $"'{fileDescriptor.Description}' {result} '{fileName}'";
            AddInfo(info);
            // Lets the view enable or disable open-folder according to the path just stored.
            NotifyOfPropertyChange(() => IsFilePathAvailable);
            Logger.LogDebug(info);
        }

        private void Upload(FileDescriptor fileDescriptor)
        {
            string fileName  = "";
            bool   isSuccess = false;
            
            try
            {
                using (OpenFileDialog openFileDialog = new OpenFileDialog())
                {
                    openFileDialog.Title = Strings.Lookup("Generic", "Copy Process Recipe");

                    // As with downloads, cancelling adds no result line.
                    if (openFileDialog.ShowDialog() != DialogResult.OK)
                    {
                        return;
                    }

                    fileName = openFileDialog.FileName;
                }

                // Same exact round-trip check as in Download, so a non-canonical Id is reported as
                // failed.
                if (int.TryParse(fileDescriptor.Id, out int intFileDescriptorId) &&
                    intFileDescriptorId.ToString() == fileDescriptor.Id)
                {
                    _cameraProxy.Camera.UploadFile((UploadFileId) intFileDescriptorId, fileName);
                    isSuccess = true;
                }
            }
            catch (Exception exception)
            {
                Logger.LogWarning("Could not upload file. " + exception.Message);
            }

            string result;
            if (isSuccess)
            {
                result = Strings.Lookup("Camera", "successfully uploaded to camera as");
            }
            else
            {
                result = Strings.Lookup("Camera", "failed to upload to camera as");
            }

            // Unlike the download message, the local path comes first and the camera file's
            // description second.
            string info = $"'{fileName}' {result} '{fileDescriptor.Description}'";
            AddInfo(info);
            Logger.LogDebug(info);
        }

        private void OpenFolder(string path)
        {
            try
            {
                // Explorer's /select switch opens the containing folder with the file highlighted;
                // the quotes keep a path with spaces as one argument.
                System.Diagnostics.Process.Start("explorer.exe", "/select,\"" + path + "\"");
            }
            catch (Exception exception)
            {
                Logger.LogWarning("Could not show file '" + path + "' in folder. " + exception.Message);
            }
        }

        private void ClearInfo()
        {
            _infoBuilder.Clear();
            NotifyOfPropertyChange(() => Info);
        }

        private void AddInfo(string msg)
        {
            _infoBuilder.AppendLine(msg);
            NotifyOfPropertyChange(() => Info);
        }

        #endregion

        // BINDING VARIABLES
        public string TransferText
        {
            get
            {
                if (_transferType == TransferType.Download)
                {
                    return Strings.Lookup("Generic", "Download");
                }

                return Strings.Lookup("Generic", "Upload");
            }
        }
        public bool TransferInProgress
        {
            get => _transferInProgress;
            set => Set(ref _transferInProgress, value);
        }

        public string Info => _infoBuilder.ToString();

        public int FileListIndex
        {
            get => _fileListIndex;
            // The index is stored even when out of range, and only EnableTransfer reflects
            // validity; for example, 3 with three entries (0 to 2) disables transfer.
            set
            {
                _fileListIndex = value;
                if (_fileListIndex >= _fileDescriptorList.Count ||
                    _fileListIndex < 0)
                {
                    EnableTransfer = false;
                    return;
                }
                
                EnableTransfer = true;
            }
        }
        public bool EnableTransfer
        {
            get => _enableTransfer;
            set => Set(ref _enableTransfer, value);
        }

        public bool IsFilePathAvailable => !string.IsNullOrEmpty(_lastDownloadedFileName);
    }
}

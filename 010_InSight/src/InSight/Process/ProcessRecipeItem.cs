/*
 * Wraps a ProcessRecipe for data binding in the UI. Each setter writes through to the recipe,
 * raises its own property change, refreshes the example destination path when the value affects
 * it, and raises OnChanged with the recipe. The constructor adds a handler so that every OnChanged
 * also raises a DisplayName change. Enum settings are exposed as strings that are parsed back by
 * name, paired with lists of the allowed names. The folder and file name view models are built on
 * first access; from then on, changes in the underlying name builders refresh the example path and
 * raise OnChanged.
 */
using Caliburn.Micro;
using InSight.TokenPathBuildingService;
using InSight.TokenPathBuildingService.Ui;
using P1WindowsFoundation.FileNameBuilder;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace InSight.Process
{
    internal class ProcessRecipeItem : PropertyChangedBase, IRecipeItem
    {
        /// <summary>
        /// Sibling recipes that CheckName compares against. The caller's list is held by reference;
        /// without one the list is empty, so no name ever clashes.
        /// </summary>
        private IList<ProcessRecipe> _recipes;
        /// <summary>
        /// Optional name rule; when it is absent, IsNameValid is always true.
        /// </summary>
        private Func<ProcessRecipe, bool>? _validateName;
        private FileNameBuildingViewModel? _fileNameBuildingViewModel;
        private FileNameBuildingViewModel? _folderNameBuildingViewModel;

        /// <summary>
        /// Filled by UpdateExampleDestination at the end of the constructor.
        /// </summary>
        private string _destinationPathExample = "";

        public ProcessRecipeItem(ProcessRecipe recipe, Action<ProcessRecipe>? onChangedAction = null, List<ProcessRecipe>? recipes = null, Func<ProcessRecipe, bool>? validateName = null)
        {
            Recipe = recipe;
            if(recipes == null)
            {
                _recipes = new List<ProcessRecipe>();
            }
            else
            {
                _recipes = recipes;
            }
            _validateName = validateName;
            if (onChangedAction != null)
            {
                // Attached before the DisplayName handler, so the caller's action runs first on
                // each OnChanged.
                OnChanged += onChangedAction;
            }
            OnChanged += _ =>
            {
                NotifyModificationState();
            };
            // Setters refresh the example only when their own value changes, so it is computed
            // once here up front.
            UpdateExampleDestination();
        }

        public event Action<ProcessRecipe>? OnChanged;
        /// <summary>
        /// Raises OnChanged without altering anything, letting outside code report edits made
        /// directly on Recipe.
        /// </summary>
        public void Update()
        {
            P1Infrastructure.Logging.Logger.LogDebug("Updated recipe "+Recipe.Name);
            OnChanged?.Invoke(Recipe);
        }

        /// <summary>
        /// Decides whether value may become the new name and rewrites it to a free name when it
        /// clashes with a sibling. Returns false for an empty value or the current name, and true
        /// otherwise. A value no sibling uses passes unchanged.
        /// </summary>
        private bool CheckName(ref string value)
        {
            var names = _recipes.Select(p => p.Name).ToList();
            string nameCandidate = value;
            if (string.IsNullOrEmpty(value) || value == Recipe.Name)
                return false;

            if (!names.Contains(value))
            {
                return true;
            }

            // The item's own name is dropped so that it does not count as a clash for the recipe
            // being renamed.
            names.Remove(Recipe.Name);

            // A numbered suffix is cut at the first '(', so "Web (2)" becomes "Web". A name
            // without parentheses that no other sibling has is accepted as it is.
            if (nameCandidate.Contains("(") && nameCandidate.Contains(")"))
            {
                var index = nameCandidate.IndexOf("(");
                nameCandidate = nameCandidate.Remove(index).Trim();
            }
            else if (!nameCandidate.Contains("(") && !nameCandidate.Contains(")") &&
                     !names.Any(n => n == nameCandidate))
            {
                return true;
            }

            // Matches by substring. For example, siblings "Web", "Web (1)", "Web (3)" and "Webcam
            // (7)" with value "Web" give the numbers 1, 3 and 7 and the result "Web (8)".
            var result = names.Where(n => n.Contains(nameCandidate)).ToList();
            if (result.Count > 0)
            {
                // Takes the text after the last '(', with ')' removed, as the suffix number; names
                // without '(' contribute nothing.
                var numbers = result.Where(n => n.Contains("(")).Select(n => n.Substring(n.LastIndexOf("(") + 1).Replace(")", "")).ToList();
                int num = 100000;
                int maxNum = 0;
                foreach(var number in numbers)
                {
                    // TryParse always sets num, to 0 on failure, so non-numeric suffixes count as
                    // 0.
                    int.TryParse(number, out num);
                    if (num > maxNum)
                    {
                        maxNum = num;
                    }
                }
                maxNum++;
                // One above the highest suffix found, or 1 when no suffix parsed.
                value = nameCandidate + $" ({maxNum.ToString()})";
            }
            else
            {
                value = nameCandidate;
            }

            return true;
        }

        public string ProcessRecipeFormat
        {
            get {  return Recipe.ProcessRecipeFormat; }
            set
            {
                Recipe.ProcessRecipeFormat = value;
            }
        }

        public bool IsDefaultRecipe
        {
            get { return Recipe.IsDefaultRecipe; }
        }

        public string Name
        {
            get
            {
                return Recipe.Name;
            }

            // Assigns without any uniqueness check; IsNameValid is notified because it is computed
            // from the recipe.
            set
            {
                Recipe.Name = value;
                NotifyOfPropertyChange(() => Name);
                NotifyOfPropertyChange(() => IsNameValid);
                OnChanged?.Invoke(Recipe);
            }
        }

        public string DisplayName => Recipe.DisplayName;

        public bool IsNameValid => _validateName?.Invoke(Recipe) ?? true;

        public string DestinationRootDirectory
        {
            get
            {
                return Recipe.DestinationRootDirectory;
            }
            set
            {
                // The root appears in the example path only when PlaceOutputFilesWithSourceFiles
                // is false, yet the example is always refreshed.
                P1Infrastructure.Logging.Logger.LogDebug("DestinationRootDirectory: " + value);
                Recipe.DestinationRootDirectory = value;

                NotifyOfPropertyChange("DestinationRootDirectory");
                UpdateExampleDestination();
                OnChanged?.Invoke(Recipe);
            }
        }

        /// <summary>
        /// Built fresh on every get from the enum's declared names. The matching setter parses the
        /// chosen string back with Enum.Parse, which throws for a name that is not in the enum.
        /// </summary>
        public List<string> OverwriteModeList => Enum.GetValues(typeof(ProcessRecipe.OverwriteModeType)).Cast<ProcessRecipe.OverwriteModeType>().Select(v => v.ToString()).ToList();

        public string OverwriteMode
        {
            get { return Recipe.OverwriteMode.ToString(); }
            set
            {
                Recipe.OverwriteMode = (ProcessRecipe.OverwriteModeType)Enum.Parse(typeof(ProcessRecipe.OverwriteModeType), value); ;
                NotifyOfPropertyChange(() => OverwriteMode);
                UpdateExampleDestination();
                OnChanged?.Invoke(Recipe);
            }
        }

        public List<string> OutputTypeList => Enum.GetValues(typeof(ProcessRecipe.FileType)).Cast<ProcessRecipe.FileType>().Select(v => v.ToString()).ToList();

        public string OutputType
        {
            get { return Recipe.OutputFileType.ToString(); }
            set
            {
                // Assigned through the recipe's OutputFileType setter, so the file name builder's
                // example extension follows. The example path then uses the upper-cased type name
                // as a subfolder, such as "JPEG".
                Recipe.OutputFileType = (ProcessRecipe.FileType)Enum.Parse(typeof(ProcessRecipe.FileType), value); ;
                NotifyOfPropertyChange(() => OutputType);
                UpdateExampleDestination();
                OnChanged?.Invoke(Recipe);
            }
        }

        public string Adjustments
        {
            get { return Recipe.ConvertConfigSerialized; }
            set
            {
                // The catch also covers exceptions thrown by OnChanged handlers. In that case the
                // recipe already holds the new value, and the error is only logged.
                try
                {
                    Recipe.ConvertConfigSerialized = value;
                    NotifyOfPropertyChange("Adjustments");
                    OnChanged?.Invoke(Recipe);
                }
                catch (Exception)
                {
                    P1Infrastructure.Logging.Logger.LogWarning("AdjustmentsTable is not complete. Missing " + value);
                }
            }
        }

        public bool PlaceOutputFilesWithSourceFiles
        {
            get { return Recipe.PlaceOutputFilesWithSourceFiles; }
            set
            {
                // Switches the example path between a location beside the source files and one
                // under DestinationRootDirectory.
                P1Infrastructure.Logging.Logger.LogDebug(string.Format("Relative: {0}", value));

                Recipe.PlaceOutputFilesWithSourceFiles = value;
                NotifyOfPropertyChange("PlaceOutputFilesWithSourceFiles");
                UpdateExampleDestination();
                OnChanged?.Invoke(Recipe);
            }
        }

        public int JpegQuality
        {
            get { return Recipe.JpegQuality; }
            set
            {
                Recipe.JpegQuality = value;
                NotifyOfPropertyChange("JpegQuality");
                OnChanged?.Invoke(Recipe);
            }
        }

        public bool JpegIncludeMetricCalibration
        {
            get { return Recipe.JpegIncludeMetricCalibration; }
            set
            {
                Recipe.JpegIncludeMetricCalibration = value;
                NotifyOfPropertyChange("JpegIncludeMetricCalibration");
                OnChanged?.Invoke(Recipe);
            }
        }

        public bool JpegOverwriteFocalLength
        {
            get { return Recipe.JpegOverwriteFocalLength; }
            set
            {
                Recipe.JpegOverwriteFocalLength = value;
                NotifyOfPropertyChange("JpegOverwriteFocalLength");
                OnChanged?.Invoke(Recipe);
            }
        }

        public List<string> JpegIncludeDistortionList => Enum.GetValues(typeof(ProcessRecipe.JpegDistortionType)).Cast<ProcessRecipe.JpegDistortionType>().Select(v => v.ToString()).ToList();
        public string JpegIncludeDistortionParameters
        {
            get { return Recipe.JpegIncludeDistortionParameters.ToString(); }
            set
            {
                Recipe.JpegIncludeDistortionParameters = (ProcessRecipe.JpegDistortionType)Enum.Parse(typeof(ProcessRecipe.JpegDistortionType), value); ;
                NotifyOfPropertyChange(() => JpegIncludeDistortionParameters);
                OnChanged?.Invoke(Recipe);
            }
        }

        public List<string> OutputFormatList => Enum.GetValues(typeof(ProcessRecipe.OutputFormatType)).Cast<ProcessRecipe.OutputFormatType>().Select(v => v.ToString()).ToList();

        public string OutputFormat
        {
            get { return Recipe.OutputFormat.ToString(); }
            set
            {
                Recipe.OutputFormat = (ProcessRecipe.OutputFormatType)Enum.Parse(typeof(ProcessRecipe.OutputFormatType), value);
                NotifyOfPropertyChange(() => OutputFormat);
                OnChanged?.Invoke(Recipe);
            }
        }

        public ProcessRecipe Recipe { get; set; }

        /// <summary>
        /// Runs on every OnChanged, so any edit refreshes bindings to DisplayName.
        /// </summary>
        private void NotifyModificationState()
        {
            NotifyOfPropertyChange("DisplayName");
        }

        public FileNameBuildingViewModel FileNameBuildingViewModel
        {
            get
            {
                // Built only once, and the null check also keeps the service subscription below
                // from being added twice.
                if (_fileNameBuildingViewModel == null)
                {
                    _fileNameBuildingViewModel = new FileNameBuildingViewModel(Recipe.FileNameService, 3);

                    // subscribe to internal changes on the FileNameBuildingService/FolderNameBuildingService
                    // since FileNameBuildingViewModel only contains a reference, and does not perform any logic operations itself
                    //   (and, therefore, not subscribed to the processrecipeitem.OnChanged)
                    SubscribeToFileNameService(Recipe.FileNameService);
                }
                return _fileNameBuildingViewModel;
            }
        }

        public FileNameBuildingViewModel FolderNameBuildingViewModel
        {
            get
            {
                if (_folderNameBuildingViewModel == null)
                {
                    // Follows the same lazy pattern as the file name view model, so the example
                    // path tracks folder builder edits only after this first access.
                    _folderNameBuildingViewModel = new FileNameBuildingViewModel(Recipe.FolderNameService, 1);

                    // filter folder naming to exclude invalid path characters
                    char[] invalidPathChars = Path.GetInvalidPathChars();
                    // Limits folder tokens to characters that Path.GetInvalidPathChars does not
                    // report as invalid.
                    _folderNameBuildingViewModel.SetInvalidCharacters(invalidPathChars);

                    // subscribe to internal changes on the FileNameBuildingService/FolderNameBuildingService
                    // since FileNameBuildingViewModel only contains a reference, and does not perform any logic operations itself
                    //   (and, therefore, not subscribed to the processrecipeitem.OnChanged)
                    SubscribeToFileNameService(Recipe.FolderNameService);
                }
                return _folderNameBuildingViewModel;
            }
        }

        public string DestinationPathExample
        {
            get { return _destinationPathExample; }
            // Set raises a change only when the value actually differs.
            set { Set(ref _destinationPathExample , value); }
        }

        private void SubscribeToFileNameService(IFileNameBuildingService service)
        {
            // Any property change on the service refreshes the example path and reports the recipe
            // as changed.
            EngineUtils.WeakEventHandler.PropertyChanged(service, this, (_, _, _) =>
            {
                UpdateExampleDestination();
                OnChanged?.Invoke(Recipe);
            });
        }

        public void UpdateExampleDestination()
        {
            // The separator is dropped when the folder example is empty, so no doubled backslash
            // appears.
            var seperator = @"\";
            if (string.IsNullOrEmpty(Recipe.FolderNameService.TokenExample))
            {
                seperator = "";
            }

            // For example, type Jpeg, folder example "Day1" and file example "A.jpg" give
            // ".\JPEG\Day1\A.jpg" beside the sources. With PlaceOutputFilesWithSourceFiles false
            // and root "D:\Out", they give "D:\Out\Day1\A.jpg". An empty folder example gives
            // ".\JPEG\A.jpg".
            if(PlaceOutputFilesWithSourceFiles)
            {
                DestinationPathExample = $@".\{OutputType.ToUpper()}\{Recipe.FolderNameService.TokenExample}{seperator}{Recipe.FileNameService.TokenExample}";
            }
            else
            {
                DestinationPathExample = $@"{Recipe.DestinationRootDirectory}\{Recipe.FolderNameService.TokenExample}{seperator}{Recipe.FileNameService.TokenExample}";
            }
        }
    }
}

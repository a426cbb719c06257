/*
 * Loads, stores and edits process recipes, each a JSON text file named after the recipe in the
 * application's recipe folder. The constructor copies every file from a default folder into the
 * recipe folder, marking each copy as a write-protected default. It then reads the whole recipe
 * folder into the shared recipe list of the UI configuration group. Add, import, rename and delete
 * keep the files and that list in step, re-sort the list and signal that it changed. WriteRecipe
 * does the saving: when a default recipe is saved as an ordinary one, it also rewrites the
 * untouched default under a fresh Id.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using InSight.Definitions;
using InSight.EventGroups;
using P1Infrastructure.DataEvents;
using P1Infrastructure.Localization;
using P1Infrastructure.Logging;
using P1WindowsFoundation.UiMessageBox;
using Thread = System.Threading.Thread;
using Application = System.Windows.Application;
using System.Text.Json;
using P1.ImageSdk;

namespace InSight.Process
{
    /// <summary>
    /// Every list, selection and change signal this class works with lives in the UI configuration
    /// event group it is given, so it can be shared with views.
    /// </summary>
    internal class ProcessRecipeManager
    {
        private UiConfigurationEventGroup _uiConfigurationEventGroup;
        private List<ProcessRecipe> _defaultList = new List<ProcessRecipe>();
        /// <summary>
        /// Both the unchanged-check and the file write in WriteRecipe serialize with these options,
        /// so a recipe read back from disk can match its cached text exactly.
        /// </summary>
        private readonly static JsonSerializerOptions JsonOptions = new JsonSerializerOptions { WriteIndented = true };
        private string _defaultRecipeFolder;

        /// <summary>
        /// When false, only viewing of the recipes is allowed, and no management edits are allowed.
        /// (Management operations return early without touching any persistent data.)
        /// </summary>
        private bool _isEditingEnabled = true;

        public ProcessRecipeManager(string defaultRecipeFolder, UiConfigurationEventGroup uiConfigurationEventGroup, bool enableRecipeEditing)
        {
            _isEditingEnabled = enableRecipeEditing;
            _uiConfigurationEventGroup = uiConfigurationEventGroup;
            _defaultRecipeFolder = defaultRecipeFolder;
            // Initialize runs here, so building the manager already touches the disk and fills the
            // shared recipe list.
            Initialize();
        }
        private void Initialize()
        {
            _defaultList = new List<ProcessRecipe>();

            ProcessRecipe selDef = null;

            // The stored default output recipe, if any, supplies the output folder and naming
            // settings that are copied onto every default recipe below.
            if (_uiConfigurationEventGroup.DefaultOutputFileRecipe.Data != string.Empty)
            {
                selDef =
                    JsonSerializer.Deserialize<ProcessRecipe>(
                        _uiConfigurationEventGroup.DefaultOutputFileRecipe.Data);
                selDef.SerializedCache = _uiConfigurationEventGroup.DefaultOutputFileRecipe.Data;
            }
            if (Directory.Exists(_defaultRecipeFolder))
            {
                foreach (string filename in System.IO.Directory.GetFiles(_defaultRecipeFolder))
                {
                    try
                    {
                        string cache = System.IO.File.ReadAllText(filename);
                        var name = Path.GetFileNameWithoutExtension(filename);
                        var recipe = JsonSerializer.Deserialize<ProcessRecipe>(cache); 

                        // Passing the convert settings through the image SDK's own deserialize and
                        // serialize stores them in the SDK's current format.
                        ConvertConfig updatedConfig = P1.ImageSdk.ConvertConfig.Deserialize(recipe.ConvertConfigSerialized);
                        recipe.ConvertConfigSerialized = updatedConfig.Serialize();

                        recipe.IsDefaultRecipe = true;//lock programattically to write protect
                        CopyOutputSettings(selDef, recipe);
                        try
                        {

                            recipe.Name.Trim();
                            // Reusing the Id of an already installed file with the same name keeps
                            // references such as the selected recipe Id valid across restarts.
                            var newRecipeFile = GetRecipeFilePath(recipe.Name);
                            if (File.Exists(newRecipeFile))
                            {                                
                                var existing = JsonSerializer.Deserialize<ProcessRecipe>(File.ReadAllText(newRecipeFile));
                                if (existing != null)
                                { 
                                    recipe.Id = existing.Id;
                                }
                            }
                        } 
                        catch(Exception ex)
                        {
                            Logger.LogDebug($"Unable to read existing recipe. Exception: {ex.Message}");
                        }

                        // The copy is written with writeAsDefault set, so it stays marked as a
                        // default in the recipe folder.
                        WriteRecipe(recipe, true);
                        _defaultList.Add(recipe);
                    }
                    catch (Exception e)
                    {
                        Logger.LogWarning("Could not read saved recipe. " + e.Message);
                    }
                }
            }
            else
            {
                Logger.LogError("Cannot find default recipes in " + _defaultRecipeFolder);
            }

            //get recipe
            var recipeList = Directory.GetFiles(IApplicationContext.Current.RecipeFolder);
            List<ProcessRecipe> procRecipeList = new List<ProcessRecipe>();
            foreach (string filename in recipeList)
            {
                try
                {
                    string cache = System.IO.File.ReadAllText(filename);
                    var name = Path.GetFileNameWithoutExtension(filename);
                    var data = JsonSerializer.Deserialize<ProcessRecipe>(cache);
                    data.SerializedCache = cache;
                    procRecipeList.Add(data);

                    // Check if our recipe name matches our list of default recipe names. 
                    // If so, mark this recipe as our default recipe.
                    if (_defaultList.FirstOrDefault(d => d.Name == data.Name) != null)
                    {
                        data.IsDefaultRecipe = true;
                        CopyOutputSettings(selDef, data);
                    }
                }
                catch (Exception e)
                {
                    Logger.LogWarning("Could not read saved recipe. " + e.Message);
                }
            }

            // The shared list is rebuilt from scratch, so recipes added to it before this call are
            // dropped.
            _uiConfigurationEventGroup.ProcessRecipeList.Clear();
            foreach (var recipe in procRecipeList)
            {
                _uiConfigurationEventGroup.ProcessRecipeList.Add(recipe);
            }

            if (_uiConfigurationEventGroup.ProcessRecipeList.Count == 0)
            {
                Logger.LogWarning("No process recipes found. Is the ProgramData area write-protected?");
                // With no recipes, the selection is cleared to Guid.Empty rather than left
                // pointing at a recipe that is no longer listed.
                _uiConfigurationEventGroup.SelectedProcessRecipe.Data = Guid.Empty;
            }
            SortRecipeList();
            _uiConfigurationEventGroup.ProcessRecipeListChanged.Signal();
        }

        /// <summary>
        /// Compares names against every listed recipe except the same object, so a recipe already
        /// in the list does not clash with itself; names are compared with exact, case-sensitive
        /// equality.
        /// </summary>
        public bool IsRecipeNameUnique(ProcessRecipe recipe)
        {
            foreach(var r in _uiConfigurationEventGroup.ProcessRecipeList)
            {
                if(recipe != r)
                {
                    if (recipe.Name == r.Name)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Removes any parenthesised suffix from the name, then appends one number above the
        /// highest suffix among listed names that contain the stripped name. For example, with
        /// "Scan" and "Scan (2)" listed, "Scan (2)" becomes "Scan", both names match, and the
        /// result is "Scan (3)". Matching is a substring test, so "Scan" also matches "Scan Fast".
        /// If no listed name contains it, the name is left without a suffix.
        /// </summary>
        public void CheckAndFixRecipeName(ref ProcessRecipe recipe)
        {
            //get list of names
            var nameList = _uiConfigurationEventGroup.ProcessRecipeList.Select(p => p.Name).ToList();

            //Baseline with existing names
            var matchList = nameList.ToList();

            //Drop parenthesis and whiteSpace
            if (recipe.Name.Contains("(") && recipe.Name.Contains(")"))
            {
                int openParen = recipe.Name.IndexOf("(", StringComparison.Ordinal);                
                // Everything from the first "(" onward is removed, so "A (1) (2)" becomes "A".
                recipe.Name = recipe.Name.Remove(openParen).Trim();
            }


            //shorter list
            var name = recipe.Name;
            matchList = matchList.Where(n => n.Contains(name)).ToList();

            //if they match replace
            if (matchList.Count > 0)
            {
                // The number is taken from the text after the last "(" of each matching name. For
                // example, "Scan (12)" gives "12)", then "12".
                var parenthesisList = matchList.Where(n => n.Contains("("))
                    .Select(n => n.Substring(n.LastIndexOf("(", StringComparison.Ordinal) + 1).Replace(")", "")).ToList();
                int num = 100000;
                int numToUse = 0;

                foreach (var n in parenthesisList)
                {
                    // When the text is not a number, TryParse sets num to 0, so that entry cannot
                    // raise numToUse. If no matching name carries a number, numToUse stays 0 and
                    // the suffix is " (1)".
                    int.TryParse(n, out num);
                    if (num > numToUse)
                    {
                        numToUse = num;
                    }
                }
                numToUse++;

                //append number
                recipe.Name += $" ({numToUse})";
            }
        }

        public void AddRecipe(ref ProcessRecipe recipe)
        {
            if (_isEditingEnabled == false)
            {
                return;
            }

            // A recipe added through this path is never a default, whatever flag it arrived with.
            recipe.IsDefaultRecipe = false;
            CheckAndFixRecipeName(ref recipe);
            // The name is fixed before the recipe is added, so it is not compared against itself.
            _uiConfigurationEventGroup.ProcessRecipeList.Add(recipe); //Add to list
            SortRecipeList();
            WriteRecipe(recipe);
        }

        /// <summary>
        /// Returns true when the file already matches the recipe or was written, and false for null
        /// input or any failure while writing. On success it also signals that the list changed.
        /// </summary>
        public bool WriteRecipe(ProcessRecipe recipe, bool writeAsDefault = false)
        {
            if (recipe == null)
            {
                return false;
            }

            string newSerializedCache = JsonSerializer.Serialize(recipe, JsonOptions);

            //check if we need to write, just return out if nothing changed
            if (newSerializedCache == recipe.SerializedCache)
            {
                return true;
            }

            //Preserve default state
            var recipeWasDefault = recipe.IsDefaultRecipe;
            var oldDefName = recipe.DefaultRecipeName;

            try
            {
                // Saving a default under its own name would overwrite the default file, so the
                // copy gets a numbered name such as "Name (1)" first.
                if (recipe.IsDefaultRecipe && writeAsDefault == false && recipe.Name == recipe.DefaultRecipeName)
                {
                    //add a number to duplicate renamed to default recipe
                    CheckAndFixRecipeName(ref recipe);

                }

                // From here on, the recipe's default flag follows writeAsDefault, so any ordinary
                // save turns a default recipe into a user recipe.
                recipe.IsDefaultRecipe = writeAsDefault;

                //Write it
                var json = JsonSerializer.Serialize(recipe, JsonOptions);
                recipe.SerializedCache = json;

                recipe.Name.Trim();
                var newRecipeFile = GetRecipeFilePath(recipe.Name);
                File.WriteAllText(newRecipeFile, json);

                // The default file is read back from disk and saved again under a fresh Id. It
                // then re-enters the list, so the default is still offered alongside the edited
                // copy.
                if (recipeWasDefault && writeAsDefault == false)
                {
                    var defFile = GetRecipeFilePath(oldDefName);
                    string cache = System.IO.File.ReadAllText(defFile);
                    var name = Path.GetFileNameWithoutExtension(defFile);
                    var data = JsonSerializer.Deserialize<ProcessRecipe>(cache);
                    //Write a new default with the old one
                    data.Id = Guid.NewGuid();
                    data.IsDefaultRecipe = true;
                    data.SerializedCache = JsonSerializer.Serialize(data, JsonOptions);
                    File.WriteAllText(defFile, data.SerializedCache);
                    _uiConfigurationEventGroup.ProcessRecipeList.Add(data);
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Could not write process recipe. " + e.Message);
                return false;
            }
            this._uiConfigurationEventGroup.ProcessRecipeListChanged.Signal();
            return true;
        }

        // Import one recipe.
        public void ImportRecipe()
        {
            if (_isEditingEnabled == false)
            {
                return;
            }

            try
            {
                // The dialog keeps the current folder filter to .txt files, matching the format
                // ExportRecipe writes.
                using (OpenFileDialog fileDlg = new OpenFileDialog())
                {
                    fileDlg.Title = Strings.Lookup("Generic", "Import Process Recipe");
                    fileDlg.Filter = "txt files (*.txt)|*.txt";

                    if (fileDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        string cache = System.IO.File.ReadAllText(fileDlg.FileName);
                        var data = JsonSerializer.Deserialize<ProcessRecipe>(cache);
                        // Clearing the cache makes WriteRecipe treat the imported recipe as
                        // changed, so it is written to the recipe folder.
                        data.SerializedCache = null;

                        CheckAndFixRecipeName(ref data);
                        // AddRecipe checks the name again against the same list, which strips the
                        // suffix and gives the same numbered name.
                        AddRecipe(ref data);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Could not import process recipe. " + e.Message);
            }
        }

        // Export one recipe.
        public bool ExportRecipe(ProcessRecipe recipe)
        {
            if (recipe == null)
            {
                return false;
            }

            try
            {

                // The whole recipe is exported as indented JSON, the same form ImportRecipe reads
                // back.
                string toExport = JsonSerializer.Serialize(recipe, JsonOptions);

                string initialFileName = recipe.Name + ".txt";

                string exportFileName;
                using (SaveFileDialog fileDlg = new SaveFileDialog())
                {
                    fileDlg.FileName = initialFileName;
                    fileDlg.Title = Strings.Lookup("Generic", "Export Recipe");
                    fileDlg.Filter = "Text File (*.txt)|*.txt";
                    fileDlg.FilterIndex = 0;
                    fileDlg.DefaultExt = "txt";

                    var fileResult = fileDlg.ShowDialog();

                    // Process input if the user clicked OK.
                    if (fileResult != System.Windows.Forms.DialogResult.OK)
                    {
                        // A cancelled dialog returns false, just as a failed write does, so
                        // callers cannot tell the two apart from the result.
                        return false;
                    }

                    exportFileName = fileDlg.FileName;
                }
                File.WriteAllText(exportFileName, toExport);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Could not export process recipe. " + e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// The rename only goes ahead when no file with the new name exists. On any failure the
        /// recipe's old name is restored, and the list is re-sorted and signalled in either case.
        /// </summary>
        public bool RenameRecipe(ProcessRecipe recipe, string oldName, string newName)
        {
            if (_isEditingEnabled == false)
            {
                return false;
            }

            if (recipe == null)
            {
                return false;
            }

            bool success = false;
            try
            {
                //check if a file with that name would already exist

                var newPath = GetRecipeFilePath(newName);
                if (!File.Exists(newPath))
                {
                    bool wasDefault = recipe.IsDefaultRecipe;

                    recipe.Name = newName;

                    // WriteRecipe writes the file under the new name. For a default recipe it also
                    // rewrites the default file, so only a non-default's old file is deleted
                    // afterwards.
                    if (WriteRecipe(recipe) == true)
                    {
                        if (!wasDefault)
                        {
                            File.Delete(GetRecipeFilePath(oldName));
                        }
                        success = true;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Could not rename process recipe. " + e.Message);
            }

            if (success == false)
            {
                recipe.Name = oldName;
            }

            SortRecipeList();
            this._uiConfigurationEventGroup.ProcessRecipeListChanged.Signal();

            return success;
        }

        /// <summary>
        /// The file is deleted before the list entry, so if deleting the file throws, the list and
        /// the selection stay unchanged.
        /// </summary>
        public bool DeleteRecipe(ProcessRecipe recipe)
        {
            if (_isEditingEnabled == false)
            {
                return false;
            }

            if (recipe == null)
            {
                return false;
            }

            try
            {
                File.Delete(GetRecipeFilePath(recipe.Name));
            }
            catch (Exception e)
            {
                Logger.LogWarning("Process view could not delete recipe. " + e.Message);
                return false;
            }

            try
            {
                //delete it from the list
                this._uiConfigurationEventGroup.ProcessRecipeList.Remove(recipe);
                // If the deleted recipe was selected, the selection moves to the first remaining
                // recipe, or to Guid.Empty when none are left.
                if (_uiConfigurationEventGroup.SelectedProcessRecipe.Data == recipe.Id)
                {
                    if (_uiConfigurationEventGroup.ProcessRecipeList.Count > 0)
                    {
                        _uiConfigurationEventGroup.SelectedProcessRecipe.Data =
                            this._uiConfigurationEventGroup.ProcessRecipeList[0].Id;
                    }
                    else
                    {
                        _uiConfigurationEventGroup.SelectedProcessRecipe.Data = Guid.Empty;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Process view could not remove deleted recipe from list. " + e.Message);
                return false;
            }
            this._uiConfigurationEventGroup.ProcessRecipeListChanged.Signal();
            return true;
        }

        // Export one convert config from a process recipe.
        public void ExportConvertConfigFromRecipe(ProcessRecipe recipe)
        {
            if (recipe == null)
            {
                return;
            }

            try
            {
                string toExport = recipe.ConvertConfigSerialized;

                string initialFileName = recipe.Name + "ConvertConfig.txt";

                string exportFileName;
                using (SaveFileDialog fileDlg = new SaveFileDialog())
                {
                    fileDlg.FileName = initialFileName;
                    fileDlg.Title = Strings.Lookup("Generic", "Export ConvertConfig");
                    fileDlg.Filter = "Text File (*.txt)|*.txt";
                    fileDlg.FilterIndex = 0;
                    fileDlg.DefaultExt = "txt";

                    var fileResult = fileDlg.ShowDialog();

                    // Process input if the user clicked OK.
                    if (fileResult != System.Windows.Forms.DialogResult.OK)
                    {
                        return;
                    }

                    exportFileName = fileDlg.FileName;
                }
                File.WriteAllText(exportFileName, toExport);
            }
            catch (Exception e)
            {
                // Unlike the other operations, this failure is also shown to the user in a message
                // box, not only logged.
                PopupMessage.Show(MessageNumber.NoMessageNumber, "Export ConvertConfig", "Failed to export convert config.\n" + e.Message, null, true);
                Logger.LogWarning("Could not export convert config. " + e.Message);
            }
        }

        /// <summary>
        /// Builds the full path of the recipe's file. It throws IOException if the name would
        /// resolve outside the recipe folder itself. For example, "sub/x" resolves inside a
        /// subfolder, so its parent folder differs from the recipe folder and the call throws.
        /// Callers inside try blocks therefore see a bad name as a logged failure.
        /// </summary>
        private static string GetRecipeFilePath(string recipeName)
        {
            var folder = Path.GetFullPath(IApplicationContext.Current.RecipeFolder);
            var file = Path.GetFullPath(Path.Combine(folder, recipeName + ".txt"));
            var parent = Path.GetDirectoryName(file);
            if (parent == null || !string.Equals(Path.TrimEndingDirectorySeparator(parent), Path.TrimEndingDirectorySeparator(folder), StringComparison.OrdinalIgnoreCase))
            {
                throw new IOException("Recipe name '" + recipeName + "' does not denote a file in the recipe folder.");
            }
            return file;
        }

        private void SortRecipeList()
        {
            // Keep default recipes pinned at the end so editable recipes stay in their own group.
            _uiConfigurationEventGroup.ProcessRecipeList.Sort((a, b) =>
            {
                // False sorts before true, so defaults come after the editable recipes. Within
                // each group, names are in ordinal order, ignoring case.
                int defaultComparison = a.IsDefaultRecipe.CompareTo(b.IsDefaultRecipe);
                if (defaultComparison != 0)
                {
                    return defaultComparison;
                }

                return string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase);
            });
        }

        /// <summary>
        /// Copy output settings from the source recipe to the destination recipe.
        /// </summary>
        /// <param name="source"></param>
        /// <param name="destination"></param>
        public static void CopyOutputSettings(ProcessRecipe source, ProcessRecipe destination)
        {
            // A null source, as when no default output recipe is configured, leaves the
            // destination's output settings unchanged.
            if (source == null || destination == null)
            {
                return;
            }

            destination.DestinationRootDirectory = source.DestinationRootDirectory;
            destination.PlaceOutputFilesWithSourceFiles = source.PlaceOutputFilesWithSourceFiles;
            // The file-name and folder-name services are copied as their used blocks, passed
            // through their own serialize and deserialize calls.
            var used = source.FileNameService.SerializeUsedBlocks();
            destination.FileNameService.DeserializeBlocks(used);
            var usedFolder = source.FolderNameService.SerializeUsedBlocks();
            destination.FolderNameService.DeserializeBlocks(usedFolder);
        }
    }
}

/*
 * Drives recipe handling as the installed program does. A throwaway IApplicationContext points
 * every program folder at one temp folder. Constructing ProcessRecipeManager installs the shipped
 * default recipes into the settings group and the recipe folder. One test then runs
 * ImageProcessNode's entry point on a fresh capture with the default recipe. The other adds twelve
 * same-named recipes to check they get unique names and files. Both tests set the static
 * IApplicationContext.Current, and the collection attribute keeps them from running alongside
 * other camera tests.
 */
using ImageProcessNode;
using InSight.EventGroups;
using InSight.Process;
using InSight.TokenPathBuildingService;

namespace InSight.Program.Tests;

[Collection("Simulated camera")]
public class RecipeTests
{
    /// <summary>The program's folders, as App sets them at start (here all under one folder).</summary>
    private sealed class Installation(string root) : IApplicationContext
    {
        /// <summary>
        /// Only RecipeFolder creates a directory, once at construction; every other folder is the
        /// root itself.
        /// </summary>
        public ProgramType ProgramId => ProgramType.InSight;
        public ProgramOptions.ProgramEdition DefaultEdition => ProgramOptions.ProgramEdition.Advanced;
        public string ProgramName => "InSight";
        public string ProgramShortName => "InSight";
        public bool FirstTimeRun => true;
        public string ConfigFolder => root;
        public string ConfigBackupFolder => root;
        public string DebugLogFolder => root;
        public string RecipeFolder { get; } = Directory.CreateDirectory(System.IO.Path.Combine(root, "Recipes")).FullName;
        public string CurrentProject => root;
        public string GeometricCalibrationsFolder => root;
        public string TempFolder => root;
        public string ColorProfileFolder => root;
        public string FilmCurveFolder => root;
        public string RegistrationFolder => root;
        public string CameraLogFolder => root;
        public void RestoreWindowsPositions() { }
    }

    [Fact]
    public void ANewInstallationProcessesACaptureToJpegWithTheDefaultRecipe()
    {
        using var folder = new TempFolder();
        // IApplicationContext.Current is process-wide state, so it must be set before the manager
        // or recipe code reads any folder.
        IApplicationContext.Current = new Installation(folder.Path);
        var settings = new UiConfigurationEventGroup(true, true, true);

        // As the start does: the default recipes installed beside the program.
        new ProcessRecipeManager(System.IO.Path.Combine(AppContext.BaseDirectory, "Recipes"), settings, true);
        // The manager is built only for its side effects: it fills the settings' recipe list and
        // selects a recipe.
        var recipe = settings.GetSelectedProcessRecipe();

        Assert.NotNull(recipe);
        Assert.True(recipe.IsDefaultRecipe);
        Assert.Equal(ProcessRecipe.FileType.Jpeg, recipe.OutputFileType);
        // Each recipe is stored as "<Name>.txt" in the recipe folder.
        Assert.True(File.Exists(System.IO.Path.Combine(IApplicationContext.Current.RecipeFolder, recipe.Name + ".txt")));

        // Processed as the processing manager hands a job to the worker: next to the raw file, named by the recipe.
        var image = ProjectTests.ImageOf(ProjectTests.Capture(folder.Path));
        // The output lands in a JPG subfolder of the capture folder, named by the recipe's
        // file-name blocks plus the extension for its output type.
        var output = System.IO.Path.Join(folder.Path, "JPG", recipe.FileNameService.GetResolvedString(new FileNameParamsImpl(image)) + "." + recipe.FileTypeToExtension());
        var job = new ProcessNodeParameters
        {
            InputFile = image.AbsoluteRawPath,
            OutputFile = output,
            ConvertConfigSerialized = recipe.ConvertConfigSerialized,
            FileType = "JPG",
            JpegQuality = recipe.JpegQuality,
        };
        // The job is serialised into one command-line argument, and an exit code of 0 means the
        // worker processed it.
        Assert.Equal(0, ImageProcessNode.Program.Main([job.Serialize()]));
        // The default recipe names its output after the raw file and uses the .jpg extension.
        Assert.Equal(System.IO.Path.GetFileNameWithoutExtension(image.AbsoluteRawPath) + ".jpg", System.IO.Path.GetFileName(output));
        // FF D8 is the JPEG start-of-image marker, so the written file is a real JPEG rather than
        // an empty or failed output.
        Assert.Equal([0xFF, 0xD8], File.ReadAllBytes(output)[..2]);
    }

    [Fact]
    public void EachCopyOfARecipeIsSavedUnderItsOwnNumberPastTen()
    {
        using var folder = new TempFolder();
        IApplicationContext.Current = new Installation(folder.Path);
        var settings = new UiConfigurationEventGroup(true, true, true);
        var manager = new ProcessRecipeManager(System.IO.Path.Combine(AppContext.BaseDirectory, "Recipes"), settings, true);

        // Twelve recipes with the same name are added; AddRecipe takes the recipe by ref, so it
        // can rename it before storing it.
        for (int copy = 0; copy < 12; copy++)
        {
            var recipe = new ProcessRecipe { Name = "Survey" };
            manager.AddRecipe(ref recipe);
        }

        var names = settings.ProcessRecipeList.Select(r => r.Name).Where(n => n.StartsWith("Survey")).ToList();
        Assert.Equal(12, names.Distinct().Count());
        // The eleventh copy shows numbering past single digits, so a two-digit suffix does not
        // collide with an earlier name.
        Assert.Contains("Survey (11)", names);
        // Every renamed copy must also get its own file, twelve in all.
        Assert.Equal(12, Directory.GetFiles(IApplicationContext.Current.RecipeFolder, "Survey*.txt").Length);
    }
}

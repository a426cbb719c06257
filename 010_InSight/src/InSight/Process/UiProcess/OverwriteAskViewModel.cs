/*
 * Backs the overwrite question, which appears as the content of a yes/no popup. ShallWeProceed
 * sets the file name, asks only while NeedToAskUser is set, and returns true for yes and false for
 * no. Setting FileName rebuilds Headline, and OverwriteFile and ApplyToAll are bindable properties
 * that raise change notifications through Set.
 */
using System.Threading.Tasks;
using Caliburn.Micro;
using InSight.Definitions;
using P1Infrastructure.Localization;
using P1WindowsFoundation.UiMessageBox;

namespace InSight.Process.UiProcess
{
  internal class OverwriteAskViewModel : PropertyChangedBase
  {
    public string Headline
    {
      get;
      private set;
    } = Strings.Lookup("Generic", "Output file already exists!");

    public string Question
    {
      get;
    } = Strings.Lookup("Generic", "Continue processing?");

    public string OverwriteFileText
    {
      get;
    } = Strings.Lookup("Generic", "Overwrite existing file");

    public string ApplyToAllText
    {
      get;
    } = Strings.Lookup("Generic", "Apply to all files");

    public bool NeedToAskUser
    {
      get;
      set;
    } = true;

    private bool _overwriteFile = false;
    private bool _applyToAll = true;
    private string _fileName = "";
    /// <summary>
    /// Starts true, so a call made after NeedToAskUser was set to false before any answer proceeds.
    /// </summary>
    private bool _rememberedAnswer = true;

    public OverwriteAskViewModel()
    {
    }

    public async Task<bool> ShallWeProceed(string outputFile)
    {
      FileName = outputFile;

      // Without a dialog, the result is the remembered answer.
      var continueProcessing = _rememberedAnswer;

      if (NeedToAskUser)
      {
        FileName = outputFile;

        await PopupMessage.ShowYesNoWithContent(MessageNumber.NoMessageNumber,
          "Processing",
          this,
          () => { continueProcessing = true; },
          () => { continueProcessing = false; });

        // With "apply to all" checked, which is the default, later calls skip the dialog and
        // return the same answer.
        _rememberedAnswer = continueProcessing;
        NeedToAskUser = !ApplyToAll;
      }

      return continueProcessing;
    }


    public string FileName
    {
      get { return _fileName; }
      set
      {
        _fileName = value;
        // Headline is given a private setter, so its change is announced by hand on the next line.
        Headline = "\"" + _fileName + "\" " + Strings.Lookup("Generic", "already exists!");
        NotifyOfPropertyChange(nameof(Headline));
      }
    }

    public bool OverwriteFile
    {
      get => _overwriteFile;
      set => Set(ref _overwriteFile, value);
    }

    public bool ApplyToAll
    {
      get => _applyToAll;
      set => Set(ref _applyToAll, value);
    }
  }
}

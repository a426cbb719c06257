/*
 * A test screen for the main window that exercises progress bars, popup messages, localization
 * reporting, a local key binding and a secondary test window. The constructor passes the title and
 * the add/remove key callbacks to the base class, then builds the menu. The menu has an option
 * entry tied by name to ShowText and two action entries that start progress demos. The public On…
 * methods and ShowText act independently and share no state except the popup test counter. That
 * counter is static, so every instance advances the same popup cycle.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using P1Infrastructure.Logging;
using P1Infrastructure.Localization;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiMessageBox;
using P1WindowsFoundation.UiProgressBar;
using P1WindowsFoundation.Window;
using System.Windows.Threading;
using InSight.Definitions;
using InSight.UiMain.UiProgressBar;
using InSight.UiTestWindow;
using Caliburn.Micro;

namespace InSight.UiMain.UiTestView;

class TestViewModel : MainWindowContents
{
    /// <summary>
    /// The window manager is kept for opening the test window later, and the keyboard handler is
    /// also handed to that window's view model.
    /// </summary>
    public TestViewModel(string                                                     title,
                         Action<string, List<KeyList>>                              addLocalKeys,
                         Action<string>                                             removeLocalKeys,
                         IPreviewKeyboardHandler                                    keyboardHandler,
                         IWindowManager windowManager)
        : base(title, null, addLocalKeys, removeLocalKeys)
    {
        _keyboardHandler = keyboardHandler;
        _windowManager = windowManager;

        Menu = new Menu(title, this, null);

       // The option entry refers to the property by its name string, so renaming ShowText without
       // updating nameof would break the link.
       Menu.AddOptionMenu("Option", nameof(ShowText), System.Windows.Input.Key.O);
              
        Menu.AddMenuSeparator();
        Menu.AddActionMenu("Test Progress", TestProgress);
        Menu.AddActionMenu("Test Progress Task", TestProgressFromTask);
        
        // Pressing V while this view is active only writes a debug log line; the third argument is
        // the description registered with the key.
        AddLocalViewKeys(System.Windows.Input.Key.V, 
                         () => Logger.LogDebug("You pressed V in TestView"),
                         "You pressed V in TestView");

        // One test window view model is created here and reused on every OnOpenTestWindow call.
        UiTestViewModel = new(keyboardHandler);
    }

    private void TestProgress()
    {
        // Invoke runs the async method through the calling thread's dispatcher, and the task it
        // returns is not awaited here.
        Dispatcher.CurrentDispatcher.Invoke(TestProgressAsync);
    }

    private async Task TestProgressAsync()
    {
        const int MaxL1 = 40;
        const int MaxL2 = 20;
        ICancelableProgressBar progressBar = InSight.UiMain.UiProgressBar.ProgressBar.Create("Test Progress 1");
        await progressBar.SetMax(MaxL1);
        // One step counter is shared by both bars, so their labels interleave: bar 1 shows Step 1,
        // bar 2 Step 2, then Step 3 and Step 4 in the first loop pass.
        int step = 0;
        await progressBar.UpdateProgress(1, $"Step {++step}");

        // The second bar is created with a cancel callback that only logs.
        ICancelableProgressBar progressBarOther = InSight.UiMain.UiProgressBar.ProgressBar.Create("Test Progress 2", () =>
        {
            Logger.LogDebug("Cancelled");
        });
        await progressBarOther.SetMax(MaxL2);
        await progressBarOther.UpdateProgress(1, $"Step {++step}");

        // Bar 1 gets 1 + 39 updates, which equals MaxL1 (40). Bar 2 is updated only while i < 20,
        // so it gets 1 + 19 updates, which equals MaxL2 (20).
        for (int i = 1; i < MaxL1; ++i)
        {
            Thread.Sleep(100);
            await progressBar.UpdateProgress(1, $"Step {++step}");
            if(i < MaxL2)
                await progressBarOther.UpdateProgress(1, $"Step {++step}");
        }
        // The bars close 200 ms apart, so the two closings happen one after the other.
        progressBar.Close();
        Thread.Sleep(200);
        progressBarOther.Close();

        Thread.Sleep(1200);
    }

    public void TestProgressFromTask()
    {
        // The work runs on a thread-pool thread, so the menu action returns immediately while
        // about 40 × 100 ms (4 seconds) of updates follow.
        Task.Run(() =>
        {
            const int Max = 40;
            int step = 0;
            
            ICancelableProgressBar progressBar = InSight.UiMain.UiProgressBar.ProgressBar.Create("Test Progress Task");
            progressBar.SetMax(Max);
            progressBar.UpdateProgress(1, $"Step {++step}");

            for (int i = 1; i < Max; ++i)
            {
                Thread.Sleep(100);
                progressBar.UpdateProgress(1, $"Step {++step}");
            }
            progressBar.Close();
            Logger.LogDebug("Task done");
        });
    }

    //====================================================================
    public void OnPopupTest()
    {
        // Each call shows the popup for the current counter value. Cases 0–2 close automatically
        // and cases 3–5 do not. After case 5 the counter is 6, so the next call hits default,
        // resets it to -1 and then increments it to 0; that call shows nothing, and the one after
        // restarts at case 0.
        switch (_testNo)
        {
            case 0:
                PopupMessage.ShowOK(1,
                                    "Test",
                                    "Testing popup",
                                    () => { Logger.LogDebug("OK pressed"); },
                                    myWindow:           null,                
                                    automaticClose:     true);
                break;
            case 1:
                PopupMessage.Show(MessageNumber.NoMessageNumber,
                                  "Test",
                                  "No id",
                                  myWindow:       null,
                                  automaticClose: true);
                break;
            case 2: 
                PopupMessage.ShowOKCancel(2,
                                          "Test With Button",
                                          "Continue or cancel",
                                          null, null,
                                          null,
                                          automaticClose: true);
                break;
            case 3:
                PopupMessage.ShowOK(3,
                                    "Test 3",
                                    "Testing popup",
                                    () => { Logger.LogDebug("OK pressed"); },
                                    myWindow:           null,              
                                    automaticClose:     false);
                break;
            case 4:
                PopupMessage.Show(4,
                                  "Test 4",
                                  "Strange contents",
                                  myWindow:       null,
                                  automaticClose: false);
                break;
            case 5:
                PopupMessage.ShowOKCancel(5,
                                          "Test 5 With Button",
                                          "Continue or cancel?",
                                          null, null,
                                          null,
                                          automaticClose: false);
                break;
            default:
                _testNo = -1;
                break;
        }
        ++_testNo;
    }

    public void OnShowMissingLocalizations()
    {
        // Each key reported as missing by the localization strings is logged on its own line.
        foreach (string key in Strings.MissingKeys)
            Logger.LogDebug(key);
    }

    public void OnOpenTestWindow()
    {
        _windowManager.ShowWindowAsync(UiTestViewModel);
    }

    //====================================================================
    public bool ShowText
    {
        get => _showText;
        set
        {
            // The value is logged only when Set reports that it changed, so assigning the same
            // value again is silent.
            if (Set(ref _showText, value))
            {
                Logger.LogDebug($"Show text {_showText}");
            }
        }
    }

    public UiTestWindowViewModel UiTestViewModel { get; private set; }

    //====================================================================
    static int _testNo = 0;
    /// <summary>
    /// Starts true, so the option entry begins in the on state.
    /// </summary>
    bool _showText = true;
    private IPreviewKeyboardHandler _keyboardHandler;
    private IWindowManager _windowManager;
}

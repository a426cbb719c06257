/*
 * Editor window model for geometric camera calibrations. On construction it loads the calibration
 * manager's stored list and wraps each entry in a CalibrationItem whose OnDirty event sets the
 * window-wide IsDirty flag; field edits write straight into the wrapped GeometricCalibration
 * objects. Users can add entries for project camera serials, import parameters from a text report,
 * delete, revert to the stored file, or save, which rebuilds the manager's list from the editor's
 * items and writes it to file. Closing with unsaved edits first asks whether to save. Import keeps
 * parsed text in the shared _values and _pixelSize buffers, filled by GetValues and read by
 * CheckValues, the new-item branch or OverwriteItem.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Interop;
using Caliburn.Micro;
using InSight.Calibrations;
using InSight.Project;
using System.IO;
using P1Infrastructure.Logging;
using P1WindowsFoundation.KeyboardManager;
using P1WindowsFoundation.UiCommon;
using P1WindowsFoundation.UiTitleBar;
using P1WindowsFoundation.UiMessageBox;
using Logger = P1Infrastructure.Logging.Logger;
using System.Text.RegularExpressions;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace InSight.UiMain.UiImageInfoView.CalibrationEditor
{
    class CalibrationEditorWindowViewModel : UiWindow
    {
        public TitleBarViewModel TitleBar { get; private set; }

        /// <summary>
        /// Editor-side wrappers around the manager's calibrations; Save copies them back into the
        /// manager in this order.
        /// </summary>
        public BindableCollection<CalibrationItem> CalibrationList { get; } = new BindableCollection<CalibrationItem>();

        /// <summary>
        /// -1 means nothing is selected.
        /// </summary>
        private int _selectedCalibrationIndex = -1;

        public int SelectedCalibrationIndex
        {
            get { return _selectedCalibrationIndex; }
            // Any out-of-range index, including -1, clears the selected item. Re-assigning the
            // same index still re-reads the item at that position even though Set raises no
            // change.
            set
            {
                Set(ref _selectedCalibrationIndex, value);
                if (_selectedCalibrationIndex < 0 || _selectedCalibrationIndex >= CalibrationList.Count)
                    this.SelectedCalibrationItem = null;
                else
                    this.SelectedCalibrationItem = CalibrationList[_selectedCalibrationIndex];
            }
        }

        private CalibrationItem _selectedCalibrationItem;
        public CalibrationItem SelectedCalibrationItem
        {
            get { return _selectedCalibrationItem; }
            set
            {
                // Also notifies IsCalibrationSelected, which is derived from this field and has no
                // setter of its own.
                _selectedCalibrationItem = value;
                NotifyOfPropertyChange(() => SelectedCalibrationItem);
                NotifyOfPropertyChange(() => IsCalibrationSelected);
            }
        }

        public bool IsCalibrationSelected => _selectedCalibrationItem != null;

        private readonly IWindowManager _windowManager;
        private ProjectManager _projectManager;
        private GeometricCalibrationManager _calibrationManager;

        /// <summary>
        /// Window-wide unsaved-changes flag. Any item's OnDirty, adding, importing and deleting
        /// raise it; only ClearIsDirty, after a save or revert, clears it.
        /// </summary>
        private bool _isDirty;

        public bool IsDirty
        {
            get { return _isDirty; }
            set { Set(ref _isDirty, value); }
        }

        /// <summary>
        /// Ten imported parameter strings. GetValues fills them in the order matching lines appear
        /// in the file, and readers assume that order is focal length, XP, YP, K1, K2, K3, P1, P2,
        /// B1, B2.
        /// </summary>
        private string[] _values = new string[10];
        /// <summary>
        /// Pixel size text from the import file's "H " line; empty until GetValues finds one.
        /// </summary>
        private string _pixelSize = "";

        public CalibrationEditorWindowViewModel(IPreviewKeyboardHandler previewKeyboardHandler, IWindowManager windowManager, ProjectManager projectManager, GeometricCalibrationManager calibrationManager) : base("CalibrationEditorWindow", "Calibrations", previewKeyboardHandler)
        {
            _projectManager = projectManager;
            _windowManager = windowManager;
            _calibrationManager = calibrationManager;
            // Stored calibrations are loaded before wrapping; each wrapper's OnDirty is wired so
            // field edits set the editor's IsDirty.
            _calibrationManager.ReadFromFile(Window);
            foreach (var item in _calibrationManager.CalibrationList)
            {
                var calibItem = new CalibrationItem(item.Value);
                calibItem.OnDirty += OnDirty;
                CalibrationList.Add(calibItem);
            }
        }

        protected override void OnViewAttached(object view, object context)
        {
            base.OnViewAttached(view, context);
            // The hook has to wait for SourceInitialized because the native window handle does not
            // exist before then.
            if (view is CalibrationEditorWindowView window)
                window.SourceInitialized += SourceInitialized;
        }

        protected override void OnViewLoaded(object view)
        {
            // The title bar's close callback goes through OnClose, so the unsaved-changes prompt
            // runs there too.
            TitleBar = new TitleBarViewModel(this, () => { OnClose(); }, false);
            NotifyOfPropertyChange(() => TitleBar);
            base.OnViewLoaded(view);
        }

        private void SourceInitialized(object sender, EventArgs e)
        {
            // Installs WndProc on the native window; the null-conditional call covers FromHwnd
            // returning null when no HwndSource exists for the handle.
            HwndSource.FromHwnd(new WindowInteropHelper(Window).Handle)?.AddHook(WndProc);
        }

        /// <summary>
        /// Win32 message for a double-click in the non-client area, such as the title bar.
        /// </summary>
        private int WM_NCLBUTTONDBLCLK => 0x00A3;

        private nint WndProc(nint hwnd, int msg, nint wParam, nint lParam, ref bool handled)
        {
            // Marking it handled stops default processing, so a title-bar double-click does not
            // maximize or restore the window; all other messages pass through.
            if (msg == WM_NCLBUTTONDBLCLK)
            {
                handled = true;
            }
            return IntPtr.Zero;
        }

        protected override Task OnActivatedAsync(CancellationToken cancellationToken)
        {
            return base.OnActivatedAsync(cancellationToken);
        }

        protected override Task OnDeactivateAsync(bool close, CancellationToken cancellationToken)
        {
            return base.OnDeactivateAsync(close, cancellationToken);
        }

        /// <summary>
        /// Shows the editor as a non-modal window through the window manager; the returned task is
        /// not awaited.
        /// </summary>
        public void Open()
        {
            _windowManager.ShowWindowAsync(this);
        }

        /// <summary>
        /// Setting an item's flag to false does not raise OnDirty, so this loop cannot set the
        /// window flag again.
        /// </summary>
        private void ClearIsDirty()
        {
            IsDirty = false;
            foreach (var item in CalibrationList)
                item.IsDirty = false;
        }

        public void OnClose()
        {
            // Yes saves with saveOnClose set and closes only if the save succeeded; No closes and
            // discards the edits; Cancel, a null callback, leaves the window open.
            if (IsDirty)
            {
                PopupMessage.ShowYesNoCancel(ShowType.Warn, "Calibration", "Do you want to save?", () =>
                {
                    if (Save(true))
                        TryCloseAsync();
                }, () =>
                {
                    TryCloseAsync();
                }, null, Window);
            }
            else
            {
                TryCloseAsync();
            }
        }

        public void OnRevert()
        {
            // Discards all editor edits by reloading the file and rebuilding the wrappers; the old
            // wrappers are dropped from the list.
            _calibrationManager.ReadFromFile(Window);
            CalibrationList.Clear();
            foreach (var item in _calibrationManager.CalibrationList)
            {
                var calibItem = new CalibrationItem(item.Value);
                calibItem.OnDirty += OnDirty;
                CalibrationList.Add(calibItem);
            }
            ClearIsDirty();
        }

        public bool Save(bool saveOnClose = false)
        {
            // The manager's list is rebuilt from scratch, so entries deleted in the editor are
            // also gone after saving.
            _calibrationManager.CalibrationList.Clear();
            foreach (var item in CalibrationList)
            {
                try
                {
                    // A second item with a serial number already in use throws here. The method
                    // then returns false without writing the file or clearing the dirty flags, so
                    // OnClose keeps the window open.
                    _calibrationManager.CalibrationList.Add(item.SerialNumber, item.Calibration);
                }
                catch (Exception)
                {
                    PopupMessage.Show(ShowType.Warn, "Save calibration", "Cannot add calibration\nThe serial number might already be in use", Window);
                    return false;
                }
            }
            // The file is written and the dirty state reset only after every item has been added.
            _calibrationManager.WriteToFile(saveOnClose, Window);
            ClearIsDirty();
            return true;
        }

        public void OnSave()
        {
            Save();
        }

        public void OnImport()
        {
            string serialNumber = "";
            // The outer catch covers failures while browsing for a file; the inner one covers
            // reading and parsing it. Both only log, so the user sees no message for these
            // exceptions.
            try
            {
                using var dialog = new System.Windows.Forms.OpenFileDialog();
                dialog.FileName = "";
                string localeDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                dialog.InitialDirectory = localeDir;
                dialog.Filter = "Text Document (*.txt)|*.txt|All files (*.*)|*.*";
                dialog.FilterIndex = 1;
                dialog.DefaultExt = "txt";
                dialog.CheckPathExists = true;
                dialog.CheckFileExists = false;
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    string filename = dialog.FileName;
                    string filenameNoExt = Path.GetFileNameWithoutExtension(filename);
                    try
                    {
                        // The serial number is the first run of two non-digits followed by six
                        // digits in the file name, e.g. "XY123456_report" gives "XY123456". With
                        // no match it becomes "??", so two such imports collide and the second
                        // leads to the overwrite prompt.
                        serialNumber = System.Text.RegularExpressions.Regex.Match(filenameNoExt, @"\D{2}\d{6}").Value;
                        if (serialNumber == "")
                        {
                            serialNumber = "??";
                        }

                        bool exists = false;
                        // The existence check runs before parsing, so the branch below can choose
                        // between adding and offering to overwrite.
                        foreach (var item in CalibrationList)
                        {
                            if (item.SerialNumber == serialNumber)
                            {
                                exists = true;
                            }
                        }
                        // Both checks must pass before anything is added or changed; they share
                        // the _values and _pixelSize buffers.
                        if (!GetValues(filename))
                        {
                            PopupMessage.Show(ShowType.Warn, "Import", "Could not read file. \nThe format might be wrong", Window);
                            return;
                        }

                        if (!CheckValues())
                        {
                            PopupMessage.Show(ShowType.Warn, "Import", "One or more parameter could not be read. \nPlease check the values", Window);
                            return;
                        }

                        if (!exists)
                        {
                            // double.Parse cannot fail here because CheckValues already accepted
                            // every buffer with TryParse under the same current culture.
                            CalibrationItem item = new CalibrationItem(new GeometricCalibration
                            {
                                SerialNumber = serialNumber,
                                FocalLength = double.Parse(_values[0]),
                                XP = double.Parse(_values[1]),
                                YP = double.Parse(_values[2]),
                                K1 = double.Parse(_values[3]),
                                K2 = double.Parse(_values[4]),
                                K3 = double.Parse(_values[5]),
                                P1 = double.Parse(_values[6]),
                                P2 = double.Parse(_values[7]),
                                B1 = double.Parse(_values[8]),
                                B2 = double.Parse(_values[9]),
                                PixelSize = double.Parse(_pixelSize),
                                Orientation = 0
                            });
                            // A new item starts dirty, is appended as the last entry and then
                            // selected.
                            item.IsDirty = true;
                            item.OnDirty += OnDirty;
                            CalibrationList.Add(item);
                            IsDirty = true;
                            SelectedCalibrationIndex = CalibrationList.Count - 1;
                        }
                        else
                        {
                            // Overwrite runs only on Yes; No leaves the existing item unchanged.
                            PopupMessage.ShowYesNo(ShowType.Warn, "Import calibration", "Serial number already exists.\nDo you want to overwrite?", () => { OverwriteItem(serialNumber); }, null, Window);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning("CalibrationEditor: Error while reading imported file, " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning("CalibrationEditor: Exception while browsing for files. " + ex.Message);
            }
        }

        /// <summary>
        /// Returns true only if the expected column header line appears somewhere in the file and
        /// no exception occurs. Each trimmed line containing "C ", XP, YP, K1, K2, K3, P1, P2, B1
        /// or B2 has its runs of spaces collapsed, and its fourth token goes into the next _values
        /// slot, so slots follow file order, not tag. Example: "K1 0.1 0.2 0.3" stores "0.3".
        /// </summary>
        private bool GetValues(string fileName)
        {
            bool result = false;
            try
            {
                int i = 0;
                // Buffers are reset on each call, so values from a previous import never carry
                // over into this one.
                _values = new string[10];
                _pixelSize = "";

                using StreamReader sr = new StreamReader(fileName);
                while (sr.Peek() >= 0)
                {
                    string line = sr.ReadLine();
                    line = line.Trim();

                    if (line.Contains("Camera    Initial      Total          Final        Initial         Final"))
                    {
                        result = true;
                    }
                    // A matching line with fewer than four tokens, or an eleventh matching line,
                    // throws, and the whole read then reports false.
                    if (line.Contains("C ") || line.Contains("XP") || line.Contains("YP") || line.Contains("K1") || line.Contains("K2") || line.Contains("K3") || line.Contains("P1") || line.Contains("P2") || line.Contains("B1") || line.Contains("B2"))
                    {
                        line = System.Text.RegularExpressions.Regex.Replace(line, " +", " ");
                        string[] split = line.Split(' ');
                        _values[i] = split[3].Trim();
                        i++;
                    }
                    else if (line.Contains("H "))
                    {
                        line = System.Text.RegularExpressions.Regex.Replace(line, " +", " ");
                        string[] split = line.Split(' ');
                        // The third token is the pixel size; a later "H " line overwrites an
                        // earlier one.
                        _pixelSize = split[2].Trim();
                    }
                }
            }
            catch (Exception)
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Accepts only if the pixel size and all ten parameters parse as numbers that are neither
        /// NaN nor zero. A slot left null because the file had fewer than ten tagged lines fails
        /// TryParse. Example: K3 read as "0.0" parses but is zero, so the import is refused.
        /// </summary>
        public bool CheckValues()
        {
            bool result = false;
            result = double.TryParse(_pixelSize, out double test);
            if (!result || double.IsNaN(test) || test == 0)
            {
                return false;
            }
            double[] testLine = new double[10];
            for (int i = 0; i < _values.Length; i++)
            {
                result = double.TryParse(_values[i], out testLine[i]);
                if (!result)
                {
                    break;
                }
                else if (double.IsNaN(testLine[i]) || testLine[i] == 0)
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Assigns the buffered strings through the item's setters, which parse them again and mark
        /// the item dirty; orientation resets to the first listed option.
        /// </summary>
        private void OverwriteItem(string serialNumber)
        {
            CalibrationItem item = CalibrationList.First(s => s.SerialNumber == serialNumber);
            item.FocalLength = _values[0];
            item.XP = _values[1];
            item.YP = _values[2];
            item.K1 = _values[3];
            item.K2 = _values[4];
            item.K3 = _values[5];
            item.P1 = _values[6];
            item.P2 = _values[7];
            item.B1 = _values[8];
            item.B2 = _values[9];
            item.PixelSize = _pixelSize;
            item.Orientation = item.OrientationOptions.First();
            item.IsDirty = true;
            IsDirty = true;
            SelectedCalibrationIndex = CalibrationList.Count - 1;
        }

        public void OnNew()
        {
            // Holding Ctrl adds one placeholder named "New" without any duplicate check; otherwise
            // one entry is added for each project camera serial not yet in the list.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                var item = new CalibrationItem(new GeometricCalibration { SerialNumber = "New", Orientation = 0 });
                item.IsDirty = true;
                item.OnDirty += OnDirty;
                CalibrationList.Add(item);
                IsDirty = true;
            }
            else
            {
                List<string> serialNumbers = _projectManager.CurrentProject.CameraSerialNumbers;
                if (serialNumbers.Count == 0)
                {
                    PopupMessage.Show(ShowType.Warn, "Calibration", "No camera serial numbers found in the project", Window);
                    return;
                }
                foreach (var serialNumber in serialNumbers)
                {
                    bool exists = false;
                    foreach (var item in CalibrationList)
                    {
                        if (item.SerialNumber == serialNumber)
                        {
                            exists = true;
                        }
                    }
                    // When every project serial already has an entry, nothing is added and IsDirty
                    // stays as it was.
                    if (!exists)
                    {
                        var item = new CalibrationItem(new GeometricCalibration { SerialNumber = serialNumber, Orientation = 0 });
                        item.IsDirty = true;
                        item.OnDirty += OnDirty;
                        CalibrationList.Add(item);
                        IsDirty = true;
                    }
                }
            }
            // Selects the last entry in either case, which is the newest one if anything was
            // added.
            SelectedCalibrationIndex = CalibrationList.Count - 1;
        }

        public void OnDelete()
        {
            if (!IsCalibrationSelected)
                return;
            CalibrationList.RemoveAt(_selectedCalibrationIndex);
            // Keeps the selection at the same position, or moves it to the new last entry when the
            // last one was removed. Example: deleting index 2 of 3 selects index 1; deleting the
            // only entry sets -1 and clears the selection. Re-assigning the same index is what
            // points SelectedCalibrationItem at the item that moved into that slot.
            if (_selectedCalibrationIndex >= CalibrationList.Count)
                SelectedCalibrationIndex = CalibrationList.Count - 1;
            else
                SelectedCalibrationIndex = _selectedCalibrationIndex;
            IsDirty = true;
        }

        /// <summary>
        /// Handler subscribed to every item's OnDirty event.
        /// </summary>
        public void OnDirty()
        {
            IsDirty = true;
        }

        /// <summary>
        /// On Enter, pushes the TextBox text into its bound property right away instead of waiting
        /// for focus loss. It then moves focus to the nearest focusable ancestor, so the box stops
        /// editing. The walk starts at the logical parent and continues through visual parents;
        /// other keys do nothing.
        /// </summary>
        public void TextBoxEnterUpdate(ActionExecutionContext context)
        {
            if (context.EventArgs is KeyEventArgs eventArgs && context.Source is TextBox box)
            {
                if (eventArgs.Key == Key.Enter)
                {
                    DependencyProperty property = TextBox.TextProperty;
                    BindingExpression binding = BindingOperations.GetBindingExpression(box, property);
                    if (binding != null)
                    {
                        binding.UpdateSource();
                        Keyboard.ClearFocus();
                    }
                    for (DependencyObject? parent = box.Parent; parent != null; parent = VisualTreeHelper.GetParent(parent))
                    {
                        if (parent is UIElement element && element.Focusable)
                        {
                            element.Focus();
                            return;
                        }
                    }
                }
            }
        }

        public void CheckText(object sender, EventArgs e)
        {
            if (e is TextCompositionEventArgs ee)
            {
                // Swallows typed text containing any character other than digits, '.', 'E', 'e' or
                // '-'; e.g. "5" and "e" pass, while "a" or "," is blocked.
                ee.Handled = Regex.IsMatch(ee.Text, "[^0-9.Ee-]+");
            }
        }
    }
}

// Stands in for Excel-DNA's ribbon and task pane support (ExcelDna.Integration.CustomUI and
// .Extensibility): the ExcelRibbon base class that Excel loads as a COM add-in, the ribbon and
// control objects Office hands to its callbacks, and custom task panes. host/InsightHost loads
// the ribbons, reads their XML and calls the callbacks; a task pane is a plain window here.
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ExcelDna.Integration.Extensibility;

namespace ExcelDna.Integration.Extensibility
{
    public enum ext_ConnectMode
    {
        ext_cm_Startup = 1,
    }

    public enum ext_DisconnectMode
    {
        ext_dm_HostShutdown = 0,
    }
}

namespace ExcelDna.Integration.CustomUI
{
    /// <summary>
    /// A ribbon add-in: Excel connects it, asks GetCustomUI for its ribbon XML, then calls the
    /// callbacks that XML names on the subclass, by name.
    /// </summary>
    [ComVisible(true)]
    public class ExcelRibbon
    {
        /// <summary>The ribbon XML; there is no .dna file to take a default from.</summary>
        public virtual string GetCustomUI(string RibbonID) => null;

        public virtual void OnConnection(object Application, ext_ConnectMode ConnectMode, object AddInInst, ref Array custom) { }
        public virtual void OnDisconnection(ext_DisconnectMode RemoveMode, ref Array custom) { }
        public virtual void OnBeginShutdown(ref Array custom) { }
    }

    /// <summary>The loaded ribbon, handed to the onLoad callback.</summary>
    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string ControlID);
    }

    /// <summary>The control a callback is made for.</summary>
    public interface IRibbonControl
    {
        string Id { get; }
        string Tag { get; }
        object Context { get; }
    }

    public enum MsoCTPDockPosition
    {
        msoCTPDockPositionLeft = 0,
        msoCTPDockPositionTop = 1,
        msoCTPDockPositionRight = 2,
        msoCTPDockPositionBottom = 3,
        msoCTPDockPositionFloating = 4,
    }

    public enum MsoCTPDockPositionRestrict
    {
        msoCTPDockPositionRestrictNone = 0,
    }

    public delegate void CustomTaskPaneEventHandler(CustomTaskPane CustomTaskPaneInst);

    /// <summary>
    /// A task pane holding a user control. The stand-in Excel has no window to dock it to, so it
    /// is a window of its own; closing it hides it, as Excel's close button does.
    /// </summary>
    public class CustomTaskPane
    {
        private readonly Form _frame;

        internal CustomTaskPane(Control content, string title)
        {
            ContentControl = content;
            Title = title;
            content.Dock = DockStyle.Fill;
            _frame = new Form { Text = title, FormBorderStyle = FormBorderStyle.SizableToolWindow, ShowInTaskbar = false };
            _frame.Controls.Add(content);
            _frame.VisibleChanged += (s, e) => VisibleStateChange?.Invoke(this);
            _frame.FormClosing += (s, e) =>
            {
                if (e.CloseReason != CloseReason.UserClosing) return;
                e.Cancel = true;
                _frame.Hide();
            };
        }

        public event CustomTaskPaneEventHandler VisibleStateChange;

        public object Application => ExcelDnaUtil.Application;
        public object ContentControl { get; }
        public string Title { get; }
        public bool Visible { get => _frame.Visible; set => _frame.Visible = value; }
        public int Width { get => _frame.Width; set => _frame.Width = value; }
        public int Height { get => _frame.Height; set => _frame.Height = value; }
        public MsoCTPDockPosition DockPosition { get; set; } = MsoCTPDockPosition.msoCTPDockPositionRight;
        public MsoCTPDockPositionRestrict DockPositionRestrict { get; set; }
    }

    public static class CustomTaskPaneFactory
    {
        /// <summary>Creates a hidden pane holding a new <paramref name="userControlType"/>.</summary>
        public static CustomTaskPane CreateCustomTaskPane(Type userControlType, string title) =>
            new CustomTaskPane((Control)Activator.CreateInstance(userControlType), title);
    }
}

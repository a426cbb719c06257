// Stands in for Office's CommandBars as Excel exposes them (the right-click bars "Cell",
// "List Range Popup" and "PivotTable Context Menu", whose controls add-ins add, find and delete),
// and for Excel's Dialogs (built-in dialogs by id; with no user here, Show records the call and
// returns as a confirmed dialog does).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Excel
{
    public class CommandBars : MarshalByRefObject, IEnumerable
    {
        private readonly List<CommandBar> _bars;

        internal CommandBars(ApplicationClass app)
        {
            Application = app;
            _bars = new[] { "Cell", "List Range Popup", "PivotTable Context Menu" }
                .Select(n => new CommandBar(this, n)).ToList();
        }

        public ApplicationClass Application { get; }
        public object Parent => Application;
        public int Count => _bars.Count;

        /// <summary>The control whose OnAction macro is running (set while Execute runs it).</summary>
        public CommandBarControl ActionControl { get; internal set; }

        public CommandBar this[object Index]
        {
            get
            {
                if (Index is string s)
                    return _bars.FirstOrDefault(b => string.Equals(b.Name, s, StringComparison.OrdinalIgnoreCase)) ?? throw Errors.Com("Invalid procedure call or argument");
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > Count) throw Errors.Com("Invalid procedure call or argument");
                return _bars[i - 1];
            }
        }

        internal int IndexOf(CommandBar bar) => _bars.IndexOf(bar) + 1;

        public IEnumerator GetEnumerator() => _bars.GetEnumerator();
    }

    public class CommandBar : MarshalByRefObject
    {
        private readonly CommandBars _bars;

        internal CommandBar(CommandBars bars, string name)
        {
            _bars = bars;
            Name = name;
            Controls = new CommandBarControls(bars, this);
        }

        public ApplicationClass Application => _bars.Application;
        public object Parent => _bars;
        public string Name { get; set; }
        public bool Enabled { get; set; } = true;
        public int Index => _bars.IndexOf(this);
        public int Width { get; set; } = 200;
        public int Top { get; set; }
        public int Left { get; set; }
        public CommandBarControls Controls { get; }
    }

    public class CommandBarControls : MarshalByRefObject, IEnumerable
    {
        internal readonly List<CommandBarControl> Items = new List<CommandBarControl>();
        private readonly CommandBars _bars;

        internal CommandBarControls(CommandBars bars, object parent) { _bars = bars; Parent = parent; }

        public ApplicationClass Application => _bars.Application;
        public object Parent { get; }
        public int Count => Items.Count;

        /// <summary>Adds a control of the given type (msoControlButton 1, msoControlPopup 10) at Before (one-based) or at the end.</summary>
        public CommandBarControl Add(object Type = null, object Id = null, object Parameter = null, object Before = null, object Temporary = null)
        {
            int type = Type == null || Type is System.Reflection.Missing ? 1 : Convert.ToInt32(Type);
            int id = Id == null || Id is System.Reflection.Missing ? 1 : Convert.ToInt32(Id);
            var control = new CommandBarControl(_bars, this, type, id);
            if (Parameter != null && !(Parameter is System.Reflection.Missing)) control.Parameter = Convert.ToString(Parameter);
            if (Before == null || Before is System.Reflection.Missing)
                Items.Add(control);
            else
            {
                int before = Convert.ToInt32(Before);
                if (before < 1 || before > Items.Count + 1) throw Errors.Com("Invalid procedure call or argument");
                Items.Insert(before - 1, control);
            }
            return control;
        }

        /// <summary>A control by one-based position or by caption.</summary>
        public CommandBarControl this[object Index]
        {
            get
            {
                if (Index is string s)
                    return Items.FirstOrDefault(c => string.Equals(c.Caption, s, StringComparison.OrdinalIgnoreCase)) ?? throw Errors.Com("Invalid procedure call or argument");
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > Count) throw Errors.Com("Invalid procedure call or argument");
                return Items[i - 1];
            }
        }

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    /// <summary>A button (Type 1) or a popup (Type 10) that holds controls of its own.</summary>
    public class CommandBarControl : MarshalByRefObject
    {
        private readonly CommandBars _bars;
        private readonly CommandBarControls _owner;

        internal CommandBarControl(CommandBars bars, CommandBarControls owner, int type, int id)
        {
            _bars = bars;
            _owner = owner;
            Type = type;
            Id = id;
            if (type == 10) Controls = new CommandBarControls(bars, this);
        }

        public ApplicationClass Application => _bars.Application;
        public object Parent => _owner.Parent;
        public int Type { get; }
        public int Id { get; }
        public bool BeginGroup { get; set; }
        public string Caption { get; set; } = "";
        public string DescriptionText { get; set; } = "";
        public bool Enabled { get; set; } = true;
        public string OnAction { get; set; } = "";
        public string TooltipText { get; set; } = "";
        public string Tag { get; set; } = "";
        public bool Visible { get; set; } = true;
        public string Parameter { get; set; } = "";
        public int FaceId { get; set; }
        public int Index => _owner.Items.IndexOf(this) + 1;

        /// <summary>The controls of a popup; a button has none.</summary>
        public CommandBarControls Controls { get; }

        public void Delete(object Temporary = null)
        {
            if (!_owner.Items.Remove(this)) throw Errors.Com();
        }

        /// <summary>What a click does: runs the OnAction macro, with this control as CommandBars.ActionControl.</summary>
        public void Execute()
        {
            if (string.IsNullOrEmpty(OnAction)) return;
            var previous = _bars.ActionControl;
            _bars.ActionControl = this;
            try { Application.Run(OnAction); }
            finally { _bars.ActionControl = previous; }
        }
    }

    public class Dialogs : MarshalByRefObject
    {
        internal Dialogs(ApplicationClass app) { Application = app; }
        public ApplicationClass Application { get; }
        public object Parent => Application;
        private readonly Dictionary<int, Dialog> _dialogs = new Dictionary<int, Dialog>();

        /// <summary>The built-in dialogs asked for so far.</summary>
        public int Count => _dialogs.Count;

        /// <summary>The calls of Show, oldest first: the dialog's id and the arguments given.</summary>
        public List<Tuple<int, object[]>> Shown { get; } = new List<Tuple<int, object[]>>();

        /// <summary>A built-in dialog by its xlBuiltInDialog id.</summary>
        public Dialog this[object Index]
        {
            get
            {
                int id = Convert.ToInt32(Index);
                if (!_dialogs.TryGetValue(id, out var d)) _dialogs[id] = d = new Dialog(this, id);
                return d;
            }
        }
    }

    public class Dialog : MarshalByRefObject
    {
        private readonly Dialogs _dialogs;
        private readonly int _id;
        internal Dialog(Dialogs dialogs, int id) { _dialogs = dialogs; _id = id; }
        public ApplicationClass Application => _dialogs.Application;
        public object Parent => _dialogs;

        /// <summary>Records the call and returns True, as the dialog does when the user confirms it (leaving the cell as it is).</summary>
        public bool Show(object Arg1 = null, object Arg2 = null, object Arg3 = null, object Arg4 = null, object Arg5 = null, object Arg6 = null, object Arg7 = null, object Arg8 = null, object Arg9 = null, object Arg10 = null, object Arg11 = null, object Arg12 = null, object Arg13 = null, object Arg14 = null, object Arg15 = null, object Arg16 = null, object Arg17 = null, object Arg18 = null, object Arg19 = null, object Arg20 = null, object Arg21 = null, object Arg22 = null, object Arg23 = null, object Arg24 = null, object Arg25 = null, object Arg26 = null, object Arg27 = null, object Arg28 = null, object Arg29 = null, object Arg30 = null)
        {
            _dialogs.Shown.Add(Tuple.Create(_id, new[] { Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30 }));
            return true;
        }
    }
}

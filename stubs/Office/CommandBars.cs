// Stand-in for Office's command bars (Microsoft.Office.Core) that part 003 calls: bars with
// buttons and combo boxes whose properties the host shows, and buttons that can be pressed
// (Execute raises Click as Office does). The Click delegate and MsoTriState are the embedded
// interop types in 003_SynoLin/src/Microsoft/Office/Core.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Core
{
    public enum MsoControlType { msoControlButton = 1, msoControlEdit = 2, msoControlDropdown = 3, msoControlComboBox = 4 }
    public enum MsoButtonStyle { msoButtonAutomatic = 0, msoButtonIcon = 1, msoButtonCaption = 2, msoButtonIconAndCaption = 3 }
    public enum MsoBarPosition { msoBarLeft = 0, msoBarTop = 1, msoBarRight = 2, msoBarBottom = 3, msoBarFloating = 4 }

    public class CommandBars : IEnumerable
    {
        private readonly List<CommandBar> _bars = new List<CommandBar>();
        internal readonly Action<string> Log;

        public CommandBars(Action<string> log) { Log = log; }

        /// <summary>Raised when a bar or a control on it changes.</summary>
        public event EventHandler Changed;
        internal void OnChanged() { Changed?.Invoke(this, EventArgs.Empty); }

        /// <summary>A bar by name or 1-based position; like Office, throws when there is none.</summary>
        public CommandBar this[object Index]
        {
            get
            {
                CommandBar bar = Index is string ? _bars.FirstOrDefault(b => b.Name == (string)Index)
                    : Convert.ToInt32(Index) >= 1 && Convert.ToInt32(Index) <= _bars.Count ? _bars[Convert.ToInt32(Index) - 1] : null;
                if (bar == null) throw new ArgumentException("No command bar " + Index);
                return bar;
            }
        }

        /// <summary>
        /// Position, MenuBar and Temporary are ignored and the bar always goes last, while Office
        /// uses them to place the bar and to remove a temporary one when the application closes.
        /// </summary>
        public CommandBar Add(object Name = null, object Position = null, object MenuBar = null, object Temporary = null)
        {
            CommandBar bar = new CommandBar(this, Convert.ToString(Name));
            _bars.Add(bar);
            OnChanged();
            return bar;
        }

        internal void Remove(CommandBar bar) { _bars.Remove(bar); OnChanged(); }

        public IEnumerator GetEnumerator() { return _bars.ToList().GetEnumerator(); }
    }

    public class CommandBar
    {
        private bool _visible;

        internal CommandBar(CommandBars bars, string name)
        {
            Bars = bars; Name = name;
            Controls = new CommandBarControls(this);
        }

        internal CommandBars Bars { get; private set; }
        public string Name { get; private set; }
        public CommandBarControls Controls { get; private set; }
        public bool Visible { get { return _visible; } set { _visible = value; Bars.OnChanged(); } }

        public void Delete() { Bars.Remove(this); }
    }

    public class CommandBarControls : IEnumerable
    {
        private readonly CommandBar _bar;
        private readonly List<CommandBarControl> _controls = new List<CommandBarControl>();

        internal CommandBarControls(CommandBar bar) { _bar = bar; }

        /// <summary>Adds a button, or a combo box for msoControlComboBox and msoControlDropdown.</summary>
        public CommandBarControl Add(object Type = null, object Id = null, object Parameter = null, object Before = null, object Temporary = null)
        {
            // Any type but the two combo kinds gives a button, so msoControlEdit yields a button
            // and not the edit box Office creates; Id, Parameter, Before and Temporary are ignored
            // and the control always goes last.
            MsoControlType type = Type is MsoControlType ? (MsoControlType)Type : MsoControlType.msoControlButton;
            CommandBarControl control = type == MsoControlType.msoControlComboBox || type == MsoControlType.msoControlDropdown
                ? (CommandBarControl)new CommandBarComboBox(_bar) : new CommandBarButton(_bar);
            _controls.Add(control);
            _bar.Bars.OnChanged();
            return control;
        }

        public IEnumerator GetEnumerator() { return _controls.ToList().GetEnumerator(); }
    }

    public class CommandBarControl
    {
        private string _caption = "", _tooltipText = "";
        private bool _visible = true;
        protected readonly CommandBar Bar;

        internal CommandBarControl(CommandBar bar) { Bar = bar; }

        protected void Changed() { Bar.Bars.OnChanged(); }
        public string Caption { get { return _caption; } set { _caption = value; Changed(); } }
        public string TooltipText { get { return _tooltipText; } set { _tooltipText = value; Changed(); } }
        public bool Visible { get { return _visible; } set { _visible = value; Changed(); } }
    }

    public class CommandBarButton : CommandBarControl
    {
        internal CommandBarButton(CommandBar bar) : base(bar) { }

        public MsoButtonStyle Style { get; set; }
        public stdole.IPictureDisp Picture { get; set; }
        public stdole.IPictureDisp Mask { get; set; }

        public event _CommandBarButtonEvents_ClickEventHandler Click;

        /// <summary>Presses the button. Like Office, an exception from a Click handler is logged, not passed on.</summary>
        public void Execute()
        {
            bool cancel = false;
            try
            {
                Click?.Invoke(this, ref cancel);
            }
            catch (Exception e)
            {
                Bar.Bars.Log(Caption + ": " + e);
            }
        }
    }

    public class CommandBarComboBox : CommandBarControl
    {
        private readonly List<string> _items = new List<string>();
        private int _listIndex;

        internal CommandBarComboBox(CommandBar bar) : base(bar) { }

        public int ListCount { get { return _items.Count; } }
        /// <summary>The 1-based index of the chosen item; 0 when none is chosen.</summary>
        public int ListIndex { get { return _listIndex; } set { _listIndex = value; Changed(); } }

        public string get_List(int Index) { return _items[Index - 1]; }

        public void AddItem(string Text, object Index = null)
        {
            if (Index is int) _items.Insert((int)Index - 1, Text); else _items.Add(Text);
            Changed();
        }
    }
}

// Stands in for Office's shared library (Microsoft.Office.Core in office.dll): the ribbon interfaces,
// CommandBars with their popups and buttons (Click raised by Execute), and the COM add-in list (kept
// in the store file).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using OfficeStandIn;

namespace Microsoft.Office.Core
{
    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    /// <summary>Implemented by the host.</summary>
    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string ControlID);
    }

    /// <summary>Implemented by the host.</summary>
    public interface IRibbonControl
    {
        string Id { get; }
        object Context { get; }
        string Tag { get; }
    }

    public enum MsoControlType
    {
        msoControlButton = 1,
        msoControlPopup = 10
    }

    public enum MsoButtonStyle
    {
        msoButtonAutomatic = 0,
        msoButtonIcon = 1,
        msoButtonCaption = 2,
        msoButtonIconAndCaption = 3
    }

    public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

    /// <summary>An explorer's bars; every explorer starts with "Menu Bar" (ActiveMenuBar) and "Standard".</summary>
    public class CommandBars : IEnumerable
    {
        private readonly List<CommandBar> _bars = new List<CommandBar>();

        internal CommandBars()
        {
            _bars.Add(new CommandBar("Menu Bar"));
            _bars.Add(new CommandBar("Standard"));
        }

        public CommandBar ActiveMenuBar { get { return _bars[0]; } }

        public IEnumerator GetEnumerator() { return _bars.ToArray().GetEnumerator(); }
    }

    public class CommandBar
    {
        private readonly CommandBarControls _controls;

        internal CommandBar(string name)
        {
            Name = name;
            Visible = true;
            _controls = new CommandBarControls();
        }

        public string Name { get; set; }
        public bool Visible { get; set; }
        public CommandBarControls Controls { get { return _controls; } }
    }

    public class CommandBarControls : IEnumerable
    {
        private readonly List<CommandBarControl> _list = new List<CommandBarControl>();
        internal CommandBarControls() { }

        /// <summary>Adds a CommandBarButton (Type msoControlButton or missing) or a CommandBarPopup
        /// (msoControlPopup), before the 1-based position Before when given.</summary>
        public CommandBarControl Add([Optional] object Type, [Optional] object Id, [Optional] object Parameter, [Optional] object Before, [Optional] object Temporary)
        {
            var type = Type == null || Type == System.Type.Missing ? MsoControlType.msoControlButton : (MsoControlType)Convert.ToInt32(Type);
            CommandBarControl c;
            switch (type)
            {
                case MsoControlType.msoControlButton: c = new CommandBarButton(); break;
                case MsoControlType.msoControlPopup: c = new CommandBarPopup(); break;
                // Any control type other than a button or a popup throws NotSupportedException in
                // this stub, unlike Office, which also supports edit boxes, drop-downs and combo
                // boxes.
                default: throw new NotSupportedException("stand-in: only buttons and popups are supported");
            }
            // The Id, Parameter and Temporary arguments are ignored in this stub, so passing a
            // built-in control Id still yields a blank custom control, whereas Office copies that
            // built-in control.
            int before = Before == null || Before == System.Type.Missing ? 0 : Convert.ToInt32(Before);
            if (before >= 1 && before <= _list.Count) _list.Insert(before - 1, c);
            else _list.Add(c);
            return c;
        }

        public IEnumerator GetEnumerator() { return _list.ToArray().GetEnumerator(); }
    }

    public class CommandBarControl
    {
        internal CommandBarControl()
        {
            Caption = "";
            Tag = "";
            TooltipText = "";
            Visible = true;
            Enabled = true;
        }

        public string Caption { get; set; }
        public string Tag { get; set; }
        public string TooltipText { get; set; }
        public bool Visible { get; set; }
        public bool Enabled { get; set; }
        public bool BeginGroup { get; set; }
    }

    public class CommandBarButton : CommandBarControl
    {
        internal CommandBarButton() { Style = MsoButtonStyle.msoButtonAutomatic; }

        public MsoButtonStyle Style { get; set; }
        public event _CommandBarButtonEvents_ClickEventHandler Click;

        /// <summary>Raises Click(this, ref cancel), as a user's click does (the host calls it).</summary>
        public void Execute()
        {
            var h = Click;
            bool cancel = false;
            if (h != null) h(this, ref cancel);
        }
    }

    public class CommandBarPopup : CommandBarControl
    {
        private readonly CommandBar _bar = new CommandBar("");
        internal CommandBarPopup() { }

        /// <summary>The popup's menu.</summary>
        public CommandBarControls Controls { get { return _bar.Controls; } }
    }

    /// <summary>The COM add-ins listed in the store file.</summary>
    public class COMAddIns : IEnumerable
    {
        private readonly StoreData _store;
        internal COMAddIns(StoreData store) { _store = store; }

        /// <summary>By 1-based index or ProgId.</summary>
        public COMAddIn Item(object Index)
        {
            var progId = Index as string;
            var a = progId != null ? _store.AddIns.FirstOrDefault(x => string.Equals(x.ProgId, progId, StringComparison.OrdinalIgnoreCase))
                                   : Convert.ToInt32(Index) >= 1 && Convert.ToInt32(Index) <= _store.AddIns.Count ? _store.AddIns[Convert.ToInt32(Index) - 1] : null;
            if (a == null) throw new ArgumentException("Value does not fall within the expected range.");
            return new COMAddIn(_store, a);
        }

        public IEnumerator GetEnumerator()
        {
            return _store.AddIns.Select(a => new COMAddIn(_store, a)).ToArray().GetEnumerator();
        }
    }

    public class COMAddIn
    {
        private readonly StoreData _store;
        private readonly AddInData _a;
        internal COMAddIn(StoreData store, AddInData a) { _store = store; _a = a; }

        public string ProgId { get { return _a.ProgId; } }
        public string Description { get { return _a.Description; } }

        /// <summary>Whether the add-in is loaded; a change is saved to the store file.</summary>
        public bool Connect
        {
            get { return _a.Connect; }
            set
            {
                // Setting Connect here only flips the stored flag and saves the store file; no
                // add-in is actually loaded or unloaded, unlike Office.
                if (_a.Connect == value) return;
                _a.Connect = value;
                _store.Save();
            }
        }
    }
}

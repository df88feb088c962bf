// Stands in for Office's ribbon inside the Outlook.exe stand-in: renders the customUI XML an add-in returns
// from GetCustomUI (tabs, groups, buttons) as a ToolStrip and calls its callbacks by name, as Office does.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Office.Core;

namespace OutlookHost
{
    class RibbonControl : IRibbonControl
    {
        public string Id { get; set; }
        public object Context { get; set; }
        public string Tag { get; set; }
    }

    /// <summary>One loaded customUI; Invalidate and InvalidateControl re-query every window showing it.</summary>
    class RibbonUI : IRibbonUI
    {
        readonly object _addin;
        readonly XElement _root;
        readonly List<RibbonBar> _bars = new List<RibbonBar>();

        public RibbonUI(object addin, string ribbonId, string xml)
        {
            _addin = addin;
            _root = XElement.Parse(xml);
            Program.Print("ribbon loaded " + ribbonId);
            var onLoad = (string)_root.Attribute("onLoad");
            if (onLoad != null) Call(onLoad, this);
        }

        public object Call(string method, object arg)
        {
            object result = null;
            Program.Run(method, () =>
            {
                var info = _addin.GetType().GetMethod(method);
                if (info == null) throw new MissingMethodException(_addin.GetType().FullName, method);
                result = info.Invoke(_addin, new[] { arg });
            });
            return result;
        }

        public RibbonBar CreateBar(object context)
        {
            var bar = new RibbonBar(this, _root, context);
            lock (_bars) _bars.Add(bar);
            bar.Disposed += (s, e) => { lock (_bars) _bars.Remove(bar); };
            return bar;
        }

        public void Invalidate()
        {
            RibbonBar[] bars;
            lock (_bars) bars = _bars.ToArray();
            foreach (var bar in bars) bar.Requery();
        }

        public void InvalidateControl(string ControlID)
        {
            // ControlID is ignored, so every control in every window showing this ribbon is asked
            // again, where Office re-queries only the named control.
            Invalidate();
        }
    }

    /// <summary>A window's ribbon: a label per tab and group, followed by its buttons.</summary>
    class RibbonBar : ToolStrip
    {
        class Node
        {
            public XElement Element;
            public RibbonControl Control;
            public ToolStripItem Item;
            public Node Parent;
        }

        readonly RibbonUI _ui;
        readonly List<Node> _nodes = new List<Node>();

        public RibbonBar(RibbonUI ui, XElement root, object context)
        {
            _ui = ui;
            GripStyle = ToolStripGripStyle.Hidden;
            LayoutStyle = ToolStripLayoutStyle.Flow;
            Dock = DockStyle.Top;
            // Only tab, group and button elements are shown, as text without images or sizes;
            // toggle buttons, menus and other controls are dropped, and buttons nested inside a
            // group's menus appear as plain buttons of that group, unlike Office.
            foreach (var tab in root.Descendants().Where(e => e.Name.LocalName == "tab"))
            {
                var tabNode = Add(tab, null, new ToolStripLabel { Font = new Font(Font, FontStyle.Bold) }, context);
                foreach (var group in tab.Elements().Where(e => e.Name.LocalName == "group"))
                {
                    var groupNode = Add(group, tabNode, new ToolStripLabel { ForeColor = Color.DimGray }, context);
                    foreach (var button in group.Descendants().Where(e => e.Name.LocalName == "button"))
                    {
                        var node = Add(button, groupNode, new ToolStripButton { Name = (string)button.Attribute("id") }, context);
                        node.Item.Click += (s, e) =>
                        {
                            Program.Print("clicked " + node.Control.Id);
                            var onAction = (string)node.Element.Attribute("onAction");
                            if (onAction != null) _ui.Call(onAction, node.Control);
                        };
                    }
                }
            }
            Requery();
        }

        Node Add(XElement element, Node parent, ToolStripItem item, object context)
        {
            var tag = (string)element.Attribute("tag");
            item.Tag = tag;
            var node = new Node
            {
                Element = element,
                Control = new RibbonControl { Id = (string)element.Attribute("id") ?? (string)element.Attribute("idMso"), Context = context, Tag = tag },
                Item = item,
                Parent = parent
            };
            _nodes.Add(node);
            Items.Add(item);
            return node;
        }

        /// <summary>Asks the callbacks again for labels, tips, visibility and enabled state (on the UI thread).</summary>
        public void Requery()
        {
            if (IsDisposed) return;
            if (InvokeRequired)
            {
                BeginInvoke((Action)Requery);
                return;
            }
            foreach (var node in _nodes)
            {
                if (node.Parent != null && !node.Parent.Item.Available)
                {
                    node.Item.Available = false;
                    continue;
                }
                var label = GetText(node, "label") ?? node.Control.Id;
                node.Item.Text = node.Parent == null ? label + ":" : node.Parent.Parent == null ? "| " + label + ":" : label;
                node.Item.ToolTipText = string.Join("\n", new[] { GetText(node, "screentip"), GetText(node, "supertip") }.Where(t => !string.IsNullOrEmpty(t)));
                if (node.Item is ToolStripButton) node.Item.Enabled = GetFlag(node, "enabled");
                node.Item.Available = GetFlag(node, "visible");
            }
        }

        string GetText(Node node, string attribute)
        {
            var callback = (string)node.Element.Attribute("get" + char.ToUpper(attribute[0]) + attribute.Substring(1));
            return callback != null ? (string)_ui.Call(callback, node.Control) : (string)node.Element.Attribute(attribute);
        }

        bool GetFlag(Node node, string attribute)
        {
            var callback = (string)node.Element.Attribute("get" + char.ToUpper(attribute[0]) + attribute.Substring(1));
            if (callback != null) return _ui.Call(callback, node.Control) as bool? ?? true;
            var value = (string)node.Element.Attribute(attribute);
            return value == null || value == "true" || value == "1";
        }
    }
}

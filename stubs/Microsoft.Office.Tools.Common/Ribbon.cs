// Stand-in for VSTO's ribbon designer types (Microsoft.Office.Tools.Ribbon): tabs, groups and controls built by the
// add-ins' designer code, kept in memory; a host raises Load with PerformLoad and a click with PerformClick.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Tools.Ribbon
{
    public enum RibbonControlIdType { Custom = 0, Office = 1 }

    public partial class RibbonControlId
    {
        public RibbonControlIdType ControlIdType { get; set; }
        public string OfficeId { get; set; }
    }

    /// <summary>Where a tab or group goes relative to a built-in one.</summary>
    public partial class RibbonPosition
    {
        internal RibbonPosition(string text) { Text = text; }
        internal string Text { get; }
        public override string ToString() => Text;
    }

    public partial class RibbonPositionFactory
    {
        public RibbonPosition BeforeOfficeId(string officeId) => new RibbonPosition("before:" + officeId);
    }

    public partial class RibbonControlEventArgs : EventArgs
    {
        internal RibbonControlEventArgs(RibbonControl control) { Control = control; }
        public RibbonControl Control { get; }
    }

    public partial class RibbonUIEventArgs : EventArgs
    {
        internal RibbonUIEventArgs(IRibbonUI ribbonUI) { RibbonUI = ribbonUI; }
        public IRibbonUI RibbonUI { get; }
    }

    /// <summary>Makes the ribbon's parts and keeps the ribbons made with it.</summary>
    public partial class RibbonFactory
    {
        internal readonly List<RibbonBase> Ribbons = new List<RibbonBase>();

        public RibbonPositionFactory RibbonPosition { get; } = new RibbonPositionFactory();

        public RibbonTab CreateRibbonTab() => new RibbonTab();
        public RibbonGroup CreateRibbonGroup() => new RibbonGroup();
        public RibbonButton CreateRibbonButton() => new RibbonButton();
        public RibbonMenu CreateRibbonMenu() => new RibbonMenu();
        public RibbonSplitButton CreateRibbonSplitButton() => new RibbonSplitButton();
        public RibbonBox CreateRibbonBox() => new RibbonBox();
        public RibbonDialogLauncher CreateRibbonDialogLauncher() => new RibbonDialogLauncher();
    }

    public partial class RibbonCollectionBase
    {
        private readonly RibbonFactory _factory;
        protected RibbonCollectionBase(RibbonFactory factory) { _factory = factory; }
        protected T GetRibbon<T>() where T : RibbonBase => _factory.Ribbons.OfType<T>().FirstOrDefault();
    }

    public partial class RibbonBase : Component
    {
        protected RibbonBase(RibbonFactory factory)
        {
            Factory = factory;
            factory.Ribbons.Add(this);
        }

        public RibbonFactory Factory { get; }
        public string Name { get; set; }
        public string RibbonType { get; set; }
        public IList<RibbonTab> Tabs { get; } = new List<RibbonTab>();
        public IRibbonUI RibbonUI { get; private set; }

        public event EventHandler<RibbonUIEventArgs> Load;

        /// <summary>Office loaded the ribbon: raises Load.</summary>
        public void PerformLoad(IRibbonUI ribbonUI = null)
        {
            RibbonUI = ribbonUI;
            Load?.Invoke(this, new RibbonUIEventArgs(ribbonUI));
        }

        public void SuspendLayout() { }
        public void ResumeLayout(bool performLayout = true) { }
        public void PerformLayout() { }
    }

    public abstract partial class RibbonComponent : Component
    {
        public string Name { get; set; }
        public string Id => Name;
        public object Tag { get; set; }
        public void SuspendLayout() { }
        public void ResumeLayout(bool performLayout = true) { }
        public void PerformLayout() { }
    }

    public abstract partial class RibbonControl : RibbonComponent
    {
        public string Label { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public string KeyTip { get; set; }
        public string SuperTip { get; set; }
        public RibbonPosition Position { get; set; }
    }

    public partial class RibbonTab : RibbonComponent
    {
        public string Label { get; set; }
        public bool Visible { get; set; } = true;
        public string KeyTip { get; set; }
        public RibbonPosition Position { get; set; }
        public RibbonControlId ControlId { get; } = new RibbonControlId();
        public IList<RibbonGroup> Groups { get; } = new List<RibbonGroup>();
    }

    public partial class RibbonGroup : RibbonComponent
    {
        public string Label { get; set; }
        public bool Visible { get; set; } = true;
        public string KeyTip { get; set; }
        public RibbonPosition Position { get; set; }
        public RibbonDialogLauncher DialogLauncher { get; set; }
        public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
        public event EventHandler<RibbonControlEventArgs> DialogLauncherClick;

        /// <summary>The user clicked the group's dialog launcher: raises DialogLauncherClick.</summary>
        public void PerformDialogLauncherClick() => DialogLauncherClick?.Invoke(this, new RibbonControlEventArgs(null));
    }

    public partial class RibbonButton : RibbonControl
    {
        public RibbonControlSize ControlSize { get; set; }
        public bool ShowImage { get; set; }
        public Image Image { get; set; }
        public string OfficeImageId { get; set; }
        public event EventHandler<RibbonControlEventArgs> Click;

        /// <summary>The user clicked the button: raises Click.</summary>
        public void PerformClick() => Click?.Invoke(this, new RibbonControlEventArgs(this));
    }

    public partial class RibbonMenu : RibbonControl
    {
        public RibbonControlSize ControlSize { get; set; }
        public bool ShowImage { get; set; }
        public Image Image { get; set; }
        public string OfficeImageId { get; set; }
        public bool Dynamic { get; set; }
        public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
    }

    public partial class RibbonSplitButton : RibbonButton
    {
        public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
    }

    public partial class RibbonBox : RibbonControl
    {
        public IList<RibbonControl> Items { get; } = new List<RibbonControl>();
    }

    public partial class RibbonDialogLauncher : RibbonComponent
    {
        public Image Image { get; set; }
        public string OfficeImageId { get; set; }
        public string SuperTip { get; set; }
        public bool Enabled { get; set; } = true;
    }

    public partial class RibbonDropDown : RibbonControl
    {
        public IList<object> Items { get; } = new List<object>();
        public object SelectedItem { get; set; }
        public bool ShowImage { get; set; }
        public Image Image { get; set; }
    }
}

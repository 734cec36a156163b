// Stand-in for VSTO's add-in base, factory and custom task panes (Microsoft.Office.Tools): a host starts the add-in
// through IEntryPoint (Startup is raised) and stops it (Shutdown is raised); only the members the add-ins call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.VisualStudio.Tools.Applications.Runtime;

namespace Microsoft.Office.Tools
{
    /// <summary>What the host's factory gives an add-in: its application, task panes and ribbon factory.</summary>
    public abstract partial class Factory
    {
        private readonly Ribbon.RibbonFactory _ribbons = new Ribbon.RibbonFactory();

        protected Factory(object hostApplication) { HostApplication = hostApplication; }

        internal object HostApplication { get; }

        public Ribbon.RibbonFactory GetRibbonFactory() => _ribbons;

        public CustomTaskPaneCollection CreateCustomTaskPaneCollection(IServiceProvider serviceProvider, object hostItemProvider,
            string primaryCookie, string identifier, object containerComponent) => new CustomTaskPaneCollection();

        public SmartTagCollection CreateSmartTagCollection(IServiceProvider serviceProvider, object hostItemProvider,
            string primaryCookie, string identifier, object containerComponent) => new SmartTagCollection();
    }

    public partial class AddInBase : Component, IEntryPoint
    {
        private readonly Factory _factory;

        protected AddInBase(Factory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            _factory = factory;
        }

        public event EventHandler Startup;
        public event EventHandler Shutdown;

        protected ICachedDataProvider DataHost => null;

        protected T GetHostItem<T>(Type type, string cookie) => (T)_factory.HostApplication;

        protected virtual void Initialize() { }
        protected virtual void InitializeDataBindings() { }
        protected virtual void FinishInitialization() { }
        protected virtual void OnStartup() => Startup?.Invoke(this, EventArgs.Empty);
        protected virtual void OnShutdown() => Shutdown?.Invoke(this, EventArgs.Empty);
        protected virtual IRibbonExtensibility CreateRibbonExtensibilityObject() => null;

        /// <summary>The add-in's ribbon XML callbacks, as Office asks for them when it loads the add-in.</summary>
        public IRibbonExtensibility RibbonExtensibility => _ribbonExtensibility ?? (_ribbonExtensibility = CreateRibbonExtensibilityObject());
        private IRibbonExtensibility _ribbonExtensibility;

        public void BeginInit() { }
        public void EndInit() { }

        void IEntryPoint.Initialize(IServiceProvider hostContext) => Initialize();
        void IEntryPoint.InitializeDataBindings() => InitializeDataBindings();
        void IEntryPoint.FinishInitialization() => FinishInitialization();
        void IEntryPoint.OnShutdown() => OnShutdown();
    }

    public partial class SmartTagCollection : IDisposable
    {
        public void BeginInit() { }
        public void EndInit() { }
        public void Dispose() { }
    }

    public partial class CustomTaskPaneCollection : IEnumerable, IDisposable
    {
        private readonly List<CustomTaskPane> _items = new List<CustomTaskPane>();

        public int Count => _items.Count;
        public CustomTaskPane this[int index] => _items[index];

        public CustomTaskPane Add(UserControl control, string title, object window = null)
        {
            var pane = new CustomTaskPane(control, title, window);
            _items.Add(pane);
            return pane;
        }

        public bool Remove(CustomTaskPane customTaskPane)
        {
            customTaskPane.Dispose();
            return _items.Remove(customTaskPane);
        }

        public void BeginInit() { }
        public void EndInit() { }

        public void Dispose()
        {
            foreach (var p in _items.ToList()) p.Dispose();
            _items.Clear();
        }

        public IEnumerator GetEnumerator() => _items.ToList().GetEnumerator();
    }

    /// <summary>A task pane holding the add-in's control; showing it raises VisibleChanged.</summary>
    public partial class CustomTaskPane : IDisposable
    {
        private bool _visible;

        internal CustomTaskPane(UserControl control, string title, object window)
        {
            Control = control;
            Title = title;
            Window = window;
        }

        public UserControl Control { get; private set; }
        public string Title { get; }
        public object Window { get; }
        public int Width { get; set; } = 300;
        public int Height { get; set; } = 600;

        public event EventHandler VisibleChanged;

        public bool Visible
        {
            get => _visible;
            set
            {
                if (_visible == value) return;
                _visible = value;
                VisibleChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public void Dispose()
        {
            Control?.Dispose();
            Control = null;
        }
    }
}

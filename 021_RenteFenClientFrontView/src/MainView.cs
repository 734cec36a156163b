/*
 * Runs the tray icon and a small pop-up window that show the sync service's state and the document
 * upload lists. Work that may come from other threads reaches the controls through
 * _syncContext.Send, which runs the delegate on the UI thread and blocks the caller until it
 * finishes. Most status changes set the tray icon, the message line and SyncCountWatcher.IsOnline
 * together. StartSyncAnimation and StopSyncAnimation share _animationFlag with a pool task that
 * cycles the sync icons. The window opens at the bottom-right of the screen, toggles on tray
 * clicks and hides when it loses focus, and the document manager is saved when the application
 * exits.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using NLog;
using BrataNia.Client.Sync;
using BrataNia.Client.Sync.Model;
using RenteFen.Client.FrontView.DocumentStatistics;
using RenteFen.Client.FrontView.DocumentUpload;
using RenteFen.Client.FrontView.DocumentUpload.Helper;
using RenteFen.Client.FrontView.Events;
using RenteFen.Client.FrontView.ToolBar;
using RenteFen.Client.FrontView.Util;
using RenteFen.Client.FrontView.Views;
using AppContext = RenteFen.Client.FrontView.Util.AppContext;
using Container = System.ComponentModel.Container;
using Task = System.Threading.Tasks.Task;
using RoutedEventArgs = System.Windows.RoutedEventArgs;
using ToggleButton = System.Windows.Controls.Primitives.ToggleButton;

namespace RenteFen.Client.FrontView
{
    public class MainView : Form, INotificationIconView, IDomainEventHandler
    {
        /// <summary>
        /// Static lock shared by StartSyncAnimation and StopSyncAnimation, so only one icon loop
        /// can be started at a time.
        /// </summary>
        private static readonly object SyncRoot = new object();
        private readonly SynchronizationContext _syncContext;
        private readonly NLog.Logger _log;
        /// <summary>
        /// Frames for the sync animation, read once here because each read of SyncIcons builds a
        /// new array.
        /// </summary>
        private readonly Icon[] _syncIcons;
        /// <summary>
        /// 1 while the sync animation should run and 0 otherwise; LoopThroughSyncIcons polls it to
        /// know when to stop.
        /// </summary>
        private byte _animationFlag;
        /// <summary>
        /// Whether the last tray click showed the window; MainView_Deactivate resets it so the next
        /// click shows the window again.
        /// </summary>
        private bool _showing;

        private IContainer components;
        private NotifyIcon StatusAndActionIcon;
        private DocumentUploadUserControl DocumentUploadUserControl;
        private ElementHost DocumentUploadElementHost;
        private DocumentStatisticsUserControl DocumentStatisticsUserControl;
        private ElementHost DocumentStatisticsElementHost;
        private ToolBarUserControl ToolBarUserControl;
        private ElementHost ToolBarElementHost;
        private ContextMenuStrip SettingsCtxMenu;
        private ToolStripMenuItem AutoRestartSvcMenuItem;

        public MainView()
        {
            InitializeComponent();
            _log = LogManager.GetLogger("MainView");
            // Read after InitializeComponent, because creating WinForms controls installs the UI
            // synchronization context on this thread; every later Send depends on this captured
            // value.
            _syncContext = SynchronizationContext.Current;
            _syncIcons = IconManagerFactory.IconManager.SyncIcons;
            DomainEvents.RegisterHandler(this);
            SyncCountWatcher.RunSyncCountWatcher();
        }

        public IconType CurrentIconType { get; set; }

        private void MainView_Load(object sender, EventArgs e)
        {
            InitializeView();
            StatusAndActionIcon.Icon = IconManagerFactory.IconManager.IdleIcon;
            DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} IS UP TO DATE");
            SyncCountWatcher.IsOnline = true;

            Application.ApplicationExit += ApplicationOnApplicationExit;
        }

        private void ApplicationOnApplicationExit(object sender, EventArgs eventArgs)
        {
            // Runs when Application.Exit is called, including the call from MainView_FormClosed,
            // so documents are saved when the window closes.
            _documentManager.Save();
        }

        /// <summary>
        /// A field initializer runs before the constructor body, so _documentManager already exists
        /// when InitializeComponent hands its Documents and Summary to DocumentUploadUserControl.
        /// </summary>
        private readonly IDocumentManager _documentManager = new DocumentManager();

        public void HideView()
        {
            // Program calls this from a background task, so the hide is sent to the UI thread.
            _syncContext.Send(o => Hide(), this);
        }

        private void InitializeView()
        {
            StartPosition = FormStartPosition.Manual;
            WindowState = FormWindowState.Normal;
            Location = CalcTopLeftPoint();
        }

        /// <summary>
        /// Runs on a pool task started by StartSyncAnimation and shows one frame every 84 ms,
        /// roughly 12 frames a second. Because i++ is post-increment, the eighth pass uses i = 7,
        /// and 7 % 6 gives frame 1. When the flag is cleared, the loop ends within one sleep and
        /// restores the idle icon.
        /// </summary>
        private void LoopThroughSyncIcons()
        {
            var i = 0;
            while (_animationFlag == 1)
            {
                var next = i++%_syncIcons.Length;
                _syncContext.Send(o => StatusAndActionIcon.Icon = _syncIcons[next], this);
                Thread.Sleep(84);
            }
            ChangeIcon(IconManagerFactory.IconManager.IdleIcon);
        }

        /// <summary>
        /// Puts the window 10 pixels in from the right edge of the primary screen's working area,
        /// with its bottom on the working area's bottom. For example, Right 1920 and Width 400 give
        /// X 1510, and Bottom 1040 and Height 480 give Y 560.
        /// </summary>
        private Point CalcTopLeftPoint()
        {
            return new Point(Screen.PrimaryScreen.WorkingArea.Right - Width - 10,
                Screen.PrimaryScreen.WorkingArea.Bottom - Height);
        }

        public void StartSyncAnimation()
        {
            lock (SyncRoot)
            {
                // A second start while the loop is already running returns early, so two tasks
                // never cycle the icon at the same time.
                if (_animationFlag == 1)
                {
                    return;
                }
                _animationFlag = 1;
                _syncContext.Send(o => DocumentUploadUserControl.SetMessage(
                    $"{IconManagerFactory.IconManager.ApplicationName} IS SYNCING"), this);
                Task.Factory.StartNew(LoopThroughSyncIcons);
            }
        }

        public void StopSyncAnimation()
        {
            lock (SyncRoot)
            {
                // Only clears the flag; the running loop sees the 0 on its next pass and switches
                // to the idle icon itself.
                _animationFlag = 0;
                _syncContext.Send(o => DocumentUploadUserControl.SetMessage(
                    $"{IconManagerFactory.IconManager.ApplicationName} IS UP TO DATE"), this);
            }
        }

        private void MainView_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Closing the window ends the whole application and raises ApplicationExit, which
            // saves the documents.
            Application.Exit();
        }

        public void ChangeIcon(Icon icon)
        {
            // Callable from any thread; a failure while setting the icon is logged rather than
            // thrown back to the caller.
            _syncContext.Send(o =>
            {
                try
                {
                    StatusAndActionIcon.Icon = icon;
                }
                catch (Exception ex)
                {
                    _log.Error(ex);
                }
            }, this);
        }

        private void MainView_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Disposing the NotifyIcon takes it out of the notification area when the form closes.
            StatusAndActionIcon.Icon.Dispose();
            StatusAndActionIcon.Dispose();
        }


        public bool CanHandle<T>(T @event) where T : DomainEvent
        {
            // Accepts every domain event; Handle acts only on the service started, stopped and
            // failed-to-start events and ignores the rest.
            return true;
        }

        public void Handle<T>(T @event) where T : DomainEvent
        {
            // A failed start and a stop are treated the same: error icon, stopped message, offline
            // flag and the window shown. ChangeIcon sends again from inside this delegate, which
            // runs inline because it is already on the UI thread.
            if (@event is LeapSyncServiceFailedToStartEvent ||
                @event is LeapSyncServiceStoppedEvent)
            {
                _syncContext.Send(o =>
                {
                    ChangeIcon(IconManagerFactory.IconManager.ErrorIcon);
                    DocumentUploadUserControl.SetMessage(
                        $"{IconManagerFactory.IconManager.ApplicationName} SERVICE STOPPED");
                    SyncCountWatcher.IsOnline = false;
                    ShowForm();
                }, this);
            }
            else if (@event is LeapSyncServiceStartedEvent)
            {
                _syncContext.Send(o =>
                {
                    ChangeIcon(IconManagerFactory.IconManager.IdleIcon);
                    DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} IS UP TO DATE");
                    SyncCountWatcher.IsOnline = true;
                }, this);
            }
        }

        /// <summary>
        /// Repositions the window every time, so it reappears in the bottom-right corner wherever
        /// it was before.
        /// </summary>
        private void ShowForm()
        {
            StartPosition = FormStartPosition.Manual;
            WindowState = FormWindowState.Normal;
            Location = CalcTopLeftPoint();
            ShowInTaskbar = false;
            Show();
            Activate();
        }

        public void ShowServiceStoppedMessage()
        {
            _syncContext.Send(o =>
            {
                DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} SERVICE STOPPED");
                SyncCountWatcher.IsOnline = false;
                // Has the same effect as a stop event in Handle, but sets the icon directly
                // instead of going through ChangeIcon.
                StatusAndActionIcon.Icon = IconManagerFactory.IconManager.ErrorIcon;
                ShowForm();
            }, this);
        }

        public void ShowServerUnreachableMessage()
        {
            _syncContext.Send(o =>
            {
                DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} SERVER UNREACHABLE");
                SyncCountWatcher.IsOnline = false;
                // An unreachable server uses the warning icon, not the error icon.
                StatusAndActionIcon.Icon = IconManagerFactory.IconManager.WarningIcon;
                ShowForm();
            }, this);
        }

        public void ShowOnlineMessage()
        {
            _syncContext.Send(o =>
            {
                // The online and offline messages change only the text and IsOnline; the tray icon
                // is left as it is.
                DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} IS ONLINE");
                SyncCountWatcher.IsOnline = true;
            }, this);
        }

        public void ShowOfflineMessage()
        {
            _syncContext.Send(o =>
            {
                DocumentUploadUserControl.SetMessage($"{IconManagerFactory.IconManager.ApplicationName} IS OFFLINE");
                SyncCountWatcher.IsOnline = false;
            }, this);
        }

        private void StatusAndActionIcon_Click(object sender, EventArgs e)
        {
            // Flips _showing on each click, so clicks alternate between showing the window and
            // hiding it.
            _showing = !_showing;
            if (_showing)
            {
                WindowState = FormWindowState.Normal;
                StartPosition = FormStartPosition.Manual;
                Location = CalcTopLeftPoint();
                Show();
                Activate();
                return;
            }
            Hide();
        }

        private void AutoRestartSvcMenuItem_Click(object sender, EventArgs e)
        {
            // Copies the item's check state into AppContext.CanStartService; the item starts
            // checked, which matches the default of true there.
            AppContext.CanStartService = AutoRestartSvcMenuItem.Checked;
        }

        private void SettingsCtxMenuOnVisibleChanged(object sender, EventArgs e)
        {
            // Keeps the toolbar's settings toggle in step with whether the settings menu is open.
            ToolBarUserControl.SetSettingsIsChecked(SettingsCtxMenu.Visible);
        }

        private void MainView_Deactivate(object sender, EventArgs e)
        {
            _showing = false;
            Hide();
        }

        public void UploadDocumentRecord(DocumentRecord documentRecord)
        {
            // These calls change the collections given to DocumentUploadUserControl, so they are
            // made on the UI thread.
            _syncContext.Send(o => _documentManager.UploadDocumentRecord(documentRecord), this);
        }

        public void UploadDocumentBinary(DocumentBinary documentBinary)
        {
            _syncContext.Send(o => _documentManager.UploadDocumentBinary(documentBinary), this);
        }

        public void UpdateSummary(int pendingDocuments)
        {
            _syncContext.Send(o => _documentManager.UpdateSummary(pendingDocuments), this);
        }

        public void Clear()
        {
            // The delegate is async, so Send returns once it reaches its first incomplete await;
            // the statistics reload can finish after Clear has returned.
            _syncContext.Send(async o =>
            {
                _documentManager.Clear();
                await DocumentStatisticsUserControl.LoadContextAsync();
            }, this);
        }

        private void ToolBarUserControlOnToggleButtonCheckedChanged(object sender, RoutedEventArgs e)
        {
            var button = ((ToggleButton) e.OriginalSource);
            // Finds the panel by name, button name plus "ElementHost"; a button named
            // "DocumentStatistics" maps to DocumentStatisticsElementHost. A null IsChecked hides
            // the panel.
            var elementHost = (ElementHost) Controls[button.Name + "ElementHost"];
            elementHost.Visible = button.IsChecked.GetValueOrDefault();
        }

        private void ToolBarUserControlOnButtonClick(object sender, RoutedEventArgs e)
        {
            // Returns while the menu is already open; otherwise opens it at the bottom-right
            // corner of the toolbar, growing up and to the right.
            if (SettingsCtxMenu.Visible)
            {
                return;
            }
            SettingsCtxMenu.Show(ToolBarElementHost,
                new Point(ToolBarElementHost.Width, ToolBarElementHost.Height),
                ToolStripDropDownDirection.AboveRight);
        }

        protected override void Dispose(bool disposing)
        {
            // components holds the NotifyIcon and the settings menu, so both are disposed here
            // with the form.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a 33-pixel toolbar at the left and two 355-pixel panels that both sit at x 33 and
        /// start hidden; the toolbar toggles show one panel at a time. The client width is 33 plus
        /// 355, which is 388, and the minimum and maximum sizes fix the form at that size.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            var resources = new ComponentResourceManager(typeof(MainView));
            StatusAndActionIcon = new NotifyIcon(components);
            DocumentUploadUserControl = new DocumentUploadUserControl();
            DocumentUploadElementHost = new ElementHost();
            DocumentStatisticsUserControl = new DocumentStatisticsUserControl();
            DocumentStatisticsElementHost = new ElementHost();
            ToolBarUserControl = new ToolBarUserControl();
            ToolBarElementHost = new ElementHost();
            SettingsCtxMenu = new ContextMenuStrip(components);
            AutoRestartSvcMenuItem = new ToolStripMenuItem();
            DocumentUploadElementHost.SuspendLayout();
            DocumentStatisticsElementHost.SuspendLayout();
            ToolBarElementHost.SuspendLayout();
            SettingsCtxMenu.SuspendLayout();
            SuspendLayout();
            // 
            // StatusAndActionIcon
            // 
            StatusAndActionIcon.BalloonTipIcon = ToolTipIcon.Info;
            StatusAndActionIcon.BalloonTipText = "Hello from NOVA";
            StatusAndActionIcon.BalloonTipTitle = IconManagerFactory.IconManager.ApplicationName;
            StatusAndActionIcon.Text = IconManagerFactory.IconManager.ApplicationName;
            StatusAndActionIcon.Visible = true;
            StatusAndActionIcon.Click += StatusAndActionIcon_Click;
            // 
            // ToolBarUserControl
            // 
            ToolBarUserControl.ToggleButtonCheckedChanged += ToolBarUserControlOnToggleButtonCheckedChanged;
            ToolBarUserControl.ToggleButtonClick += ToolBarUserControlOnButtonClick;
            // 
            // ToolBarElementHost
            // 
            ToolBarElementHost.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            ToolBarElementHost.Child = ToolBarUserControl;
            ToolBarElementHost.Location = new Point(0, 0);
            ToolBarElementHost.Margin = new Padding(0);
            ToolBarElementHost.Name = "ToolBarElementHost";
            ToolBarElementHost.Size = new Size(33, 450);
            ToolBarElementHost.TabIndex = 1;
            // 
            // DocumentUploadUserControl
            // 
            DocumentUploadUserControl.Documents = _documentManager.Documents;
            DocumentUploadUserControl.Summary = _documentManager.Summary;
            // 
            // DocumentUploadElementHost
            // 
            DocumentUploadElementHost.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            DocumentUploadElementHost.Child = DocumentUploadUserControl;
            DocumentUploadElementHost.Location = new Point(33, 0);
            DocumentUploadElementHost.Margin = new Padding(0);
            DocumentUploadElementHost.Name = "DocumentUploadElementHost";
            DocumentUploadElementHost.Size = new Size(355, 450);
            DocumentUploadElementHost.TabIndex = 1;
            DocumentUploadElementHost.Visible = false;
            // 
            // DocumentStatisticsElementHost
            // 
            DocumentStatisticsElementHost.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            DocumentStatisticsElementHost.Child = DocumentStatisticsUserControl;
            DocumentStatisticsElementHost.Location = new Point(33, 0);
            DocumentStatisticsElementHost.Margin = new Padding(0);
            DocumentStatisticsElementHost.Name = "DocumentStatisticsElementHost";
            DocumentStatisticsElementHost.Size = new Size(355, 450);
            DocumentStatisticsElementHost.TabIndex = 1;
            DocumentStatisticsElementHost.Visible = false;
            // 
            // SettingsCtxMenu
            // 
            SettingsCtxMenu.Items.AddRange(new ToolStripItem[] {AutoRestartSvcMenuItem});
            SettingsCtxMenu.Name = "SettingsCtxMenu";
            SettingsCtxMenu.Size = new Size(176, 26);
            SettingsCtxMenu.VisibleChanged += SettingsCtxMenuOnVisibleChanged;
            // 
            // AutoRestartSvcMenuItem
            // 
            AutoRestartSvcMenuItem.AutoSize = false;
            AutoRestartSvcMenuItem.Checked = true;
            AutoRestartSvcMenuItem.CheckOnClick = true;
            AutoRestartSvcMenuItem.CheckState = CheckState.Checked;
            AutoRestartSvcMenuItem.Name = "AutoRestartSvcMenuItem";
            AutoRestartSvcMenuItem.Size = new Size(176, 22);
            AutoRestartSvcMenuItem.Text = "Auto restart service";
            AutoRestartSvcMenuItem.Click += AutoRestartSvcMenuItem_Click;
            // 
            // MainView
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = SystemColors.Control;
            ClientSize = new Size(ToolBarElementHost.Size.Width + 355, 450);
            ControlBox = false;
            Controls.Add(DocumentUploadElementHost);
            Controls.Add(DocumentStatisticsElementHost);
            Controls.Add(ToolBarElementHost);
            FormBorderStyle = FormBorderStyle.SizableToolWindow;
            MaximizeBox = false;
            MaximumSize = new Size(ToolBarElementHost.Size.Width + 355, 450);
            MinimizeBox = false;
            MinimumSize = new Size(ToolBarElementHost.Size.Width + 355, 450);
            Name = "MainView";
            ShowInTaskbar = false;
            Deactivate += MainView_Deactivate;
            FormClosing += MainView_FormClosing;
            FormClosed += MainView_FormClosed;
            Load += MainView_Load;
            SettingsCtxMenu.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }
    }
}

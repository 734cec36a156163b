/*
 * Hosts a list of documents with upload status and an upload summary, and binds both to the
 * control itself. While the control is visible, a 20-second timer calls Invalidate on each
 * document on the UI thread. Hovering the message text refreshes its tooltip from
 * SyncCountWatcher.Message.
 */
using System;
using System.Collections.ObjectModel;
using System.Timers;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using RenteFen.Client.FrontView.DocumentUpload.Helper;
using BrataNia.Client.Sync.Model;

namespace RenteFen.Client.FrontView.DocumentUpload
{
    /// <summary>
    /// Interaction logic for DocumentUploadUserControl.xaml
    /// </summary>
    public partial class DocumentUploadUserControl
    {
        public static readonly DependencyProperty DocumentsProperty = DependencyProperty.Register(
            "Documents", typeof (ObservableCollection<DocumentWithUploadStatus>), typeof (DocumentUploadUserControl));

        public ObservableCollection<DocumentWithUploadStatus> Documents
        {
            get { return (ObservableCollection<DocumentWithUploadStatus>)GetValue(DocumentsProperty); }
            set { SetValue(DocumentsProperty, value); }
        }

        public static readonly DependencyProperty SummaryProperty = DependencyProperty.Register(
            "Summary", typeof(DocumentUploadSummary), typeof(DocumentUploadUserControl));

        public DocumentUploadSummary Summary
        {
            get { return (DocumentUploadSummary)GetValue(SummaryProperty); }
            set { SetValue(SummaryProperty, value); }
        }

        private readonly Timer _timer;

        public DocumentUploadUserControl()
        {
            InitializeComponent();
            // Using the control itself as data context lets the XAML bind directly to Documents
            // and Summary.
            DataContext = this;
            // The interval is 20000 ms, so ticks come every 20 seconds; a new timer starts
            // disabled and is switched on only by the visibility handler.
            _timer = new Timer()
            {
                Interval = 20000
            };
            _timer.Elapsed += TimerOnElapsed;
        }

        private void TimerOnElapsed(object sender, ElapsedEventArgs e)
        {
            // Elapsed is raised on a thread-pool thread, so the loop runs synchronously on the
            // control's dispatcher thread, where the bound documents live.
            Dispatcher.Invoke(new Action(() =>
            {
                foreach (var document in Documents)
                {
                    document.Invalidate();
                }
            }));
        }

        private void DocumentUploadUserControl_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // NewValue holds the new IsVisible value, so the timer ticks while the control is
            // shown and stops when it is hidden.
            _timer.Enabled = (bool)e.NewValue;
        }

        public void SetMessage(string message)
        {
            Message.Text = message;
        }

        private void Message_OnMouseEnter(object sender, MouseEventArgs e)
        {
            // The tooltip is read on each hover rather than bound, so it shows the latest count
            // and online state; it is null, and no tooltip appears, when offline or when the count
            // is below 10.
            Message.ToolTip = SyncCountWatcher.Message;
        }
    }
}

/*
 * A modal waiting dialog that is centred over a given parent rectangle and polls every 300 ms for
 * a response file to appear. When the file can be read, its text is stored in XmlResponse and the
 * dialog closes with DialogResult true. Cancel stops polling and closes it with false. Timer ticks
 * run off the UI thread, so each window change goes through the Dispatcher.
 */
using ElriZa.Robin.Common.Localisation;
using System;
using System.Drawing;
using System.IO;
using System.Timers;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// Interaction logic for PrecedentUsageView.xaml
    /// </summary>
    public partial class PrecedentUsageView : Window
    {
        private string _responseFilename;
        private System.Timers.Timer _timer;

        public string XmlResponse { get; set; }

        public string InfoResource
        {
            get
            {
                return LocalisationUtils.GetResource("precedentUsageView_Info_Label");
            }
        }
        public string CancelResource
        {
            get
            {
                return LocalisationUtils.GetResource("precedentUsageView_CancelButton_Label");
            }
        }

        public PrecedentUsageView(string responseFilename, Rectangle parentWindowRect)
        {
            InitializeComponent();

            PositionWindow(parentWindowRect);

            btnCancel.Click += btnCancel_Click;

            _responseFilename = responseFilename;
            InitializeTimer();
        }

        private void PositionWindow(Rectangle parentWindowRect)
        {
            WindowStartupLocation = WindowStartupLocation.Manual;
            // Centres the dialog using its own Width and Height: a parent at Left 100 with Width
            // 800 and a window Width of 400 give 100 + 400 - 200 = 300.
            this.Left = parentWindowRect.Left + 0.5 * parentWindowRect.Width - 0.5 * this.Width;
            this.Top = parentWindowRect.Top + 0.5 * parentWindowRect.Height - 0.5 * this.Height;

        }

        private void InitializeTimer()
        {
            _timer = new System.Timers.Timer();
            _timer.Elapsed += OnTimedEvent;
            // With AutoReset the timer keeps ticking until it is stopped explicitly, either on
            // Cancel or once the file is found.
            _timer.AutoReset = true;
            _timer.Interval = 300;
            _timer.Start();
        }

        private void OnTimedEvent(object source, ElapsedEventArgs e)
        {
            if (File.Exists(_responseFilename))
            {
                this.Dispatcher.Invoke(new System.Action(() =>
                {
                    // Polling stops before the read, so later ticks do not start another read of
                    // the same file.
                    _timer.Stop();
                }));
                // The file is read on the timer thread. It may still be being written when it
                // first appears, in which case polling resumes and the read is tried again.
                try
                {
                    XmlResponse = File.ReadAllText(_responseFilename);
                }
                catch (IOException)
                {
                    this.Dispatcher.Invoke(new System.Action(() =>
                    {
                        // Polling resumes only while the dialog is still shown, so a dialog closed
                        // by Cancel does not restart it.
                        if (IsVisible)
                        {
                            _timer.Start();
                        }
                    }));
                    return;
                }

                this.Dispatcher.Invoke(new System.Action(() =>
                {
                    // The caller of ShowDialog receives true and can then read XmlResponse.
                    DialogResult = true;
                    Close();
                }));

            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            _timer.Stop();
            DialogResult = false;
            Close();
        }
    }
}

/*
 * Shows a busy window whose progress value cycles on a background timer while other work runs.
 * Init builds the XAML content, makes the window its own binding source and starts a 100 ms
 * System.Timers.Timer. Each tick computes the next value off the UI thread and passes it to the
 * Dispatcher, where the ProgressValue setter raises PropertyChanged. The timer is stopped and
 * disposed either by Stop, which also closes the window, or by the Closed handler when the window
 * is closed another way.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Threading;

namespace Simple.ControlLibrary
{
    public partial class BusyWindow : Window, INotifyPropertyChanged
    {
        #region Private variables

        private System.Timers.Timer timer;
        private double _progressValue;
        private string _BusyMessage = "Please Wait...";

        #endregion

        #region Constructors

        public BusyWindow()
        {
            Init();
        }

        public BusyWindow(string Message)
        {
            Init();
            if (!String.IsNullOrEmpty(Message))
            {
                // The text goes straight to the MessageText element rather than through
                // BusyMessage, so BusyMessage keeps its default value; a null or empty message
                // leaves the element unchanged.
                MessageText.Text = Message;
            }
        }

        #endregion

        #region Supporting methods

        private void Init()
        {
            // Build the window
            InitializeComponent();
            // Bindings without their own source resolve against this window, so ProgressValue and
            // BusyMessage updates reach the UI through PropertyChanged.
            DataContext = this;

            // Create a timer and run it
            timer = new System.Timers.Timer();
            timer.Interval = 100;
            timer.Elapsed += new System.Timers.ElapsedEventHandler(Timer_Elapsed);
            timer.Start();
            Closed += (s, e) =>
            {
                timer.Stop();
                timer.Dispose();
            };
        }
        /// <summary>
        /// Runs on a thread-pool thread. It adds 10 per tick and wraps: 90 becomes 100, the next
        /// tick sees 100 and resets to 0, so one 0 to 100 cycle takes 11 ticks, about 1.1 s.
        /// </summary>
        private void Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Check your data value here
            double newVal = _progressValue;
            if (_progressValue < 100)
                newVal = _progressValue + 10;
            else
                newVal = 0;

            // Give it back to the UI, making sure to do it on the Dispatcher.
            this.Dispatcher.Invoke(new Action(() =>
            {
                ProgressValue = newVal;
            }));
        }

        public double ProgressValue
        {
            get
            {
                return _progressValue;
            }
            set
            {
                _progressValue = value;
                RaisePropertyChanged("ProgressValue");
            }
        }


        public string BusyMessage
        {
            get
            {
                return _BusyMessage;
            }
            set
            {
                _BusyMessage = value;
                RaisePropertyChanged("BusyMessage");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public void Stop()
        {
            timer.Stop();
            timer.Dispose();
            this.Close();
        }

        private void RaisePropertyChanged(string propName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
        }

        #endregion
    }
}

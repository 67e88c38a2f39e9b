/*
 * Wraps the inner periode control behind forwarding properties and Play/Stop calls. Each forwarded
 * setter calls Play again only when periode is already running, so a stopped control stays
 * stopped. The inner control's height is kept at AmplitudePercent of this control's height. It is
 * recomputed in Initialize, in the AmplitudePercent setter and on every SizeChanged, each time
 * followed by ForceResize.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace OUTPUT___FrequencyVisualizer.Controls
{
    public partial class PeriodePresenter : UserControl
    {
        public PeriodePresenter()
        {
            InitializeComponent();

            // Before the first layout pass ActualHeight is still 0, so this height starts at 0;
            // Initialize and the SizeChanged handler set the real value later.
            periode.Height = ((this.ActualHeight / 100) * _amplitudePercent);
        }

        /// <summary>
        /// Calls periode.Initialize first, then sizes periode from the current ActualHeight, then
        /// calls ForceResize, in that order.
        /// </summary>
        public void Initialize()
        {
            periode.Initialize();
            periode.Height = ((this.ActualHeight / 100) * _amplitudePercent);
            periode.ForceResize();
        }

        public void Play()
        {
            periode.Play();
        }

        public void Stop()
        {
            periode.Stop();
        }

        public bool IsRunning
        {
            get { return periode.IsRunning; }
        }

        public int Frequency
        {
            get { return periode.Frequency; }
            set
            {
                periode.Frequency = value;
                // The same pattern follows in every setter below: store the value on periode, and
                // call Play only when it is already running.
                if (periode.IsRunning) periode.Play();
            }
        }

        public bool UseCarrier
        {
            get { return periode.UseCarrier; }
            set
            {
                periode.UseCarrier = value;
                if (periode.IsRunning) periode.Play();
            }
        }

        public FrequencyTypes FrequencyType
        {
            get { return periode.FrequencyType; }
            set
            {
                periode.FrequencyType = value;
                if (periode.IsRunning) periode.Play();
            }
        }

        public TimeSpan AnimationSpeed
        {
            get { return periode.AnimationSpeed; }
            set
            {
                periode.AnimationSpeed = value;
                if (periode.IsRunning) periode.Play();
            }
        }


        public int Resolution
        {
            get { return periode.Resolution; }
            set
            {
                periode.Resolution = value;
                if (periode.IsRunning) periode.Play();
            }
        }

        public Color SinusColor
        {
            get { return periode.SinusColor; }
            set
            {
                periode.SinusColor = value;
                if (periode.IsRunning) periode.Play();
            }
        }

        private int _amplitudePercent = 100;
        public int AmplitudePercent
        {
            get { return _amplitudePercent; }
            set
            {
                // Clamps the value to 0..97, so 150 becomes 97 and -5 becomes 0; with an
                // ActualHeight of 200 and a value of 50, periode gets a height of (200 / 100) * 50
                // = 100.
                if (value > 97)
                {
                    _amplitudePercent = 97;
                }
                else if (value < 0)
                {
                    _amplitudePercent = 0;
                }
                else
                {
                    _amplitudePercent = value;
                }

                periode.Height = ((this.ActualHeight / 100) * _amplitudePercent);
                periode.ForceResize();
            }
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Takes the height from the event's NewSize instead of ActualHeight, using the same
            // percent formula as the setter above.
            periode.Height = ((e.NewSize.Height / 100) * _amplitudePercent);
            periode.ForceResize();
        }
    }
}

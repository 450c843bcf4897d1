/*
 * Wraps a TrackBar with labels showing its minimum and maximum, plus a floating label with the
 * current value while the user drags. The range and step properties pass straight through to the
 * TrackBar. A scroll shows and moves the floating label, restarts a timer and raises
 * ControlValueChanged; when the timer ticks, the label hides again. Initialize rebuilds the labels
 * and timer interval, and it runs from the constructor, Load, Refresh and whenever the control
 * becomes visible.
 */
using System;
using System.Windows.Forms;

namespace BralaVio
{
    public partial class KSliderControl : UserControl
    {
        #region Custom Events
        // A delegate type for hooking up change notifications.
        public delegate void ControlValueChangedHandler(object sender, EventArgs e);
        // An event that clients can use to be notified whenever the control changes.
        public event ControlValueChangedHandler ControlValueChanged;
        #endregion

        #region Private variables
        /// <summary>
        /// Milliseconds the floating value label stays up after the last scroll.
        /// </summary>
        private int _delay = 1000;
        #endregion

        #region Public properties
        /// <summary>
        /// Changing the range does not update the min and max labels until Initialize runs again,
        /// for example through Refresh.
        /// </summary>
        public int MinimimumValue
        {
            get { return _trackBar.Minimum; }
            set { _trackBar.Minimum = value; }
        }

        public int MaximumValue
        {
            get { return _trackBar.Maximum; }
            set { _trackBar.Maximum = value; }
        }

        public int SmallChange
        {
            get { return _trackBar.SmallChange; }
            set { _trackBar.SmallChange = value; }
        }
        public int LargeChange
        {
            get { return _trackBar.LargeChange; }
            set { _trackBar.LargeChange = value; }
        }

        public int TickFrequency
        {
            get { return _trackBar.TickFrequency; }
            set { _trackBar.TickFrequency = value; }
        }

        /// <summary>
        /// Read-only; use SetCurrentValue to move the slider from code.
        /// </summary>
        public int CurrentValue
        {
            get { return _trackBar.Value; }
        }
        #endregion

        #region Constructor(s)
        public KSliderControl()
        {
            InitializeComponent();
            MinimimumValue = 0;
            MaximumValue = 100;
            TickFrequency = 10;
            SmallChange = 1;
            LargeChange = 5;
            // The TrackBar rejects a value outside Minimum..Maximum, so the range must be set
            // first.
            SetCurrentValue(0);
            Initialize();
        }
        #endregion

        #region Event Handlers
        protected virtual void OnControlValueChanged()
        {
            ControlValueChanged?.Invoke(this, EventArgs.Empty);
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Setting the value from code does not raise the TrackBar's Scroll event, so
        /// ControlValueChanged is not raised.
        /// </summary>
        public void SetCurrentValue(int value)
        {
            _trackBar.Value = value;
        }

        public override void Refresh()
        {
            base.Refresh();
            Initialize();
        }

        public void SetDelaySeconds(int seconds)
        {
            if (seconds <= 0)
            {
                throw new ArgumentException("Delay seconds must be positive.");
            }
            // For example, 3 seconds gives an interval of 3000 ms.
            _delay = seconds * 1000;
            _delayTimer.Interval = _delay;

        }
        #endregion

        #region Private methods
        private void Initialize()
        {
            // now define the default labels text.  
            _minValueLabel.Text = _trackBar.Minimum.ToString();
            _maxValueLabel.Text = _trackBar.Maximum.ToString();

            // The dynamic value should only appear when the control is being manipulated.
            _dynamicValueLabel.Visible = false;

            // Set the delay timer interval
            _delayTimer.Interval = _delay;
        }

        private void CalculateDynamicValuePosition()
        {
            // Example: range 0..100, value 75 and width 131 give pos 0.75 and an offset of 98.25.
            double pos = (double)(_trackBar.Value - _trackBar.Minimum) / (_trackBar.Maximum - _trackBar.Minimum);
            double sliderXOffset = pos * _trackBar.Width;
            // This shifts the label up to 14 pixels toward the centre; at pos 0.75 it is 7, so
            // with Left 1 and a 30-pixel label, x = 1 + 98 - 7 - 15 = 77.
            double xadj = (pos - 0.5) * 28;
            int newLocX = _trackBar.Left + (int)sliderXOffset - ((int)xadj) -
                (_dynamicValueLabel.Width / 2);

            _dynamicValueLabel.Left = newLocX;
            _dynamicValueLabel.Text = _trackBar.Value.ToString();

            // Stopping and then starting restarts the countdown, so the label stays up for the
            // full delay after the latest scroll.
            _delayTimer.Stop();
            _delayTimer.Start();
        }
        #endregion

        #region Event Handlers
        private void _trackBar_Scroll(object sender, EventArgs e)
        {
            _dynamicValueLabel.Visible = true;
            CalculateDynamicValuePosition();

            OnControlValueChanged();
        }

        private void _delayTimer_Tick(object sender, EventArgs e)
        {
            _dynamicValueLabel.Visible = false;
            // Stopping makes the timer fire once per scroll burst.
            _delayTimer.Stop();
        }

        private void KSliderControl_Load(object sender, EventArgs e)
        {
            Initialize();
        }

        private void KSliderControl_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                Initialize();
            }
        }
        #endregion
    }
}

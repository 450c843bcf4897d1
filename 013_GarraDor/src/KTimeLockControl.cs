/*
 * Wraps KTimeLock as a designer component that polls trial state on a Windows Forms timer. Start
 * records the first and last run times and starts the timer, for demo versions only. Each tick
 * calls CheckDemoExpirationStatus, which raises OnDemoExpired and then calls Stop. Stop halts the
 * timer and stamps the last run time again. Most properties forward to the single KTimeLock
 * instance.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;


namespace GarraDor
{
	public delegate void DemoExpiredEventHandler(object sender, EventArgs e);

	public partial class KTimeLockControl : System.ComponentModel.Component
	{
		private KTimeLock timelock = new KTimeLock();

	[Category("Action"),
	Description("Fires when the demo expires")]
		public event DemoExpiredEventHandler OnDemoExpired;

		private bool isTimerRunning = false;
		public bool IsTimerRunning
		{
			get { return isTimerRunning; }
		}

		public KTimeLock Timelock
		{
			get { return timelock; }
		}

		[ReadOnly(true)]
		public int DaysInTrialPeriod
		{
			get
			{
				return timelock.DaysInTrialPeriod;
			}
			set
			{
				timelock.DaysInTrialPeriod = value;
			}
		}

		public bool TrialPeriodExpired
		{
			get
			{
				return timelock.IsTrialPeriodExpired();
			}
		}
		public bool TrialPeriodStarted
		{
			get
			{
				return timelock.IsTrialPeriodStarted();
			}

		}
		public int MinutesLeftInTrialPeriod
		{
			get
			{
				return timelock.MinutesLeftInTrialPeriod;
			}
		}

		[ReadOnly(true)]
		public string EncodedProduct
		{
			get
			{
				return timelock.EncodedProduct;
			}
		}

		[ReadOnly(true)]
		public string Product
		{
			get
			{
				return timelock.Product;
			}
			set
			{
				timelock.Product = value;
			}
		}

		public bool Started
		{
			get
			{
				return isTimerRunning;
			}
		}

		[ReadOnly(true)]
		public bool IsDemoVersion
		{
			get
			{
				return timelock.IsDemoVersion;
			}
			set
			{
				timelock.IsDemoVersion = value;
			}
		}

		public KTimeLockControl()
		{
			InitializeComponent();
		}

		public KTimeLockControl(System.ComponentModel.IContainer container)
		{
			container.Add(this);

			InitializeComponent();
		}

		protected virtual void DemoExpired()
		{
			if (OnDemoExpired != null)
			{
				EventArgs emptyArgs = new EventArgs();
				OnDemoExpired(this, emptyArgs);
			}
		}

		public void Start()
		{
			// For non-demo versions nothing happens: the timer never runs and the event never
			// fires.
			if (timelock.IsDemoVersion)
			{
				timelock.SetFirstRunTimeIfUnset();
				// The last run time is stamped before the timer starts, giving the clock-rollback
				// check a reference for this run.
				timelock.SetLastRunTime();

				tim_Monitor.Start();
				isTimerRunning = true;
			}
		}

		public void Stop()
		{
			// Exceptions from stopping the timer are swallowed, so the flag and the last run time
			// are still updated.
			try
			{
				tim_Monitor.Stop();
			}
			catch
			{
			}
			isTimerRunning = false;
			timelock.SetLastRunTime();
		}

		public void CheckDemoExpirationStatus()
		{
			// All three checks must hold. A trial that has not started, or has no last run time,
			// never raises the event.
			if (timelock.IsDemoVersion
				&& timelock.IsTrialPeriodStarted()
				&& timelock.IsTrialPeriodExpired())
			{
				// The event fires before Stop, so handlers run while IsTimerRunning is still true.
				// Stop then ends further ticks.
				DemoExpired();
				Stop();
			}
		}

		private void tim_Monitor_Tick(object sender, EventArgs e)
		{
			// Runs on the UI thread every 10000 ms, the interval set in InitializeComponent.
			CheckDemoExpirationStatus();
		}
	}
}

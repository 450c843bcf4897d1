namespace GarraDor
{
	partial class KTimeLockControl
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.tim_Monitor = new System.Windows.Forms.Timer(this.components);
			this.tim_Monitor.Interval = 10000;
			this.tim_Monitor.Tick += new System.EventHandler(this.tim_Monitor_Tick);
		}

		private System.Windows.Forms.Timer tim_Monitor;
	}
}

namespace BralaVio
{
    partial class KSliderControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this._trackBar = new System.Windows.Forms.TrackBar();
            this._minValueLabel = new System.Windows.Forms.Label();
            this._dynamicValueLabel = new System.Windows.Forms.Label();
            this._maxValueLabel = new System.Windows.Forms.Label();
            this._delayTimer = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this._trackBar)).BeginInit();
            this.SuspendLayout();
            // 
            // _trackBar
            // 
            this._trackBar.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this._trackBar.Location = new System.Drawing.Point(1, 13);
            this._trackBar.Name = "_trackBar";
            this._trackBar.Size = new System.Drawing.Size(131, 45);
            this._trackBar.TabIndex = 0;
            this._trackBar.TickStyle = System.Windows.Forms.TickStyle.TopLeft;
            this._trackBar.Scroll += new System.EventHandler(this._trackBar_Scroll);
            // 
            // _minValueLabel
            // 
            this._minValueLabel.AutoSize = true;
            this._minValueLabel.Dock = System.Windows.Forms.DockStyle.Left;
            this._minValueLabel.Location = new System.Drawing.Point(0, 0);
            this._minValueLabel.Name = "_minValueLabel";
            this._minValueLabel.Size = new System.Drawing.Size(27, 13);
            this._minValueLabel.TabIndex = 1;
            this._minValueLabel.Text = "MIN";
            this._minValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // _dynamicValueLabel
            // 
            this._dynamicValueLabel.AutoSize = true;
            this._dynamicValueLabel.Location = new System.Drawing.Point(42, 6);
            this._dynamicValueLabel.Name = "_dynamicValueLabel";
            this._dynamicValueLabel.Size = new System.Drawing.Size(30, 13);
            this._dynamicValueLabel.TabIndex = 2;
            this._dynamicValueLabel.Text = "DYN";
            this._dynamicValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // _maxValueLabel
            // 
            this._maxValueLabel.AutoSize = true;
            this._maxValueLabel.Dock = System.Windows.Forms.DockStyle.Right;
            this._maxValueLabel.Location = new System.Drawing.Point(105, 0);
            this._maxValueLabel.Name = "_maxValueLabel";
            this._maxValueLabel.Size = new System.Drawing.Size(30, 13);
            this._maxValueLabel.TabIndex = 3;
            this._maxValueLabel.Text = "MAX";
            this._maxValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // _delayTimer
            // 
            this._delayTimer.Tick += new System.EventHandler(this._delayTimer_Tick);
            // 
            // KSliderControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this._dynamicValueLabel);
            this.Controls.Add(this._maxValueLabel);
            this.Controls.Add(this._minValueLabel);
            this.Controls.Add(this._trackBar);
            this.Name = "KSliderControl";
            this.Size = new System.Drawing.Size(135, 59);
            this.Load += new System.EventHandler(this.KSliderControl_Load);
            this.VisibleChanged += new System.EventHandler(this.KSliderControl_VisibleChanged);
            ((System.ComponentModel.ISupportInitialize)(this._trackBar)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TrackBar _trackBar;
        private System.Windows.Forms.Label _minValueLabel;
        private System.Windows.Forms.Label _dynamicValueLabel;
        private System.Windows.Forms.Label _maxValueLabel;
        private System.Windows.Forms.Timer _delayTimer;
    }
}

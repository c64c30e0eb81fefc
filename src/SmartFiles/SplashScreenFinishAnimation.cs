/*
 * Shows a borderless, topmost picture centered on screen and closes it by itself when its timer
 * fires. The light gray background is the transparency key, so only the picture is visible. Close
 * can be called from any thread and is marshaled synchronously to the UI thread.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Solrivex.Common;

namespace SmartFiles
{
    public class SplashScreenFinishAnimation : Form
    {
        private IContainer components;
        private Panel pnl;
        private PictureBox pictureBoxAnimation;
        private Timer timerRemove;

        protected override void Dispose( bool disposing ) {
            if ( disposing && components != null ) {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent() {
            components = new Container();
            var resources = new ComponentResourceManager( typeof( SplashScreenFinishAnimation ) );
            pnl = new Panel();
            pictureBoxAnimation = new PictureBox();
            timerRemove = new Timer( components );
            pnl.SuspendLayout();
            ( (ISupportInitialize)( pictureBoxAnimation ) ).BeginInit();
            SuspendLayout();
            // 
            // pnl
            // 
            pnl.BackColor = Color.Transparent;
            pnl.Controls.Add( pictureBoxAnimation );
            pnl.Dock = DockStyle.Fill;
            pnl.Location = new Point( 0, 0 );
            pnl.Name = "pnl";
            pnl.Size = new Size( 624, 475 );
            pnl.TabIndex = 3;
            // 
            // pictureBoxAnimation
            // 
            pictureBoxAnimation.Dock = DockStyle.Fill;
            pictureBoxAnimation.Image = (Image)resources.GetObject( "pictureBoxAnimation.Image" );
            pictureBoxAnimation.Location = new Point( 0, 0 );
            pictureBoxAnimation.Name = "pictureBoxAnimation";
            pictureBoxAnimation.Size = new Size( 624, 475 );
            pictureBoxAnimation.SizeMode = PictureBoxSizeMode.CenterImage;
            pictureBoxAnimation.TabIndex = 3;
            pictureBoxAnimation.TabStop = false;
            // 
            // timerRemove
            // 
            timerRemove.Interval = 3500;
            timerRemove.Tick += timerRemove_Tick;
            // 
            // SplashScreenFinishAnimation
            // 
            AutoScaleDimensions = new SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.LightGray;
            ClientSize = new Size( 624, 475 );
            ControlBox = false;
            Controls.Add( pnl );
            ForeColor = SystemColors.ControlText;
            FormBorderStyle = FormBorderStyle.None;
            Location = new Point( 1100, 0 );
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SplashScreenFinishAnimation";
            Opacity = 0D;
            ShowIcon = false;
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Seriendruck";
            TopMost = true;
            TransparencyKey = Color.LightGray;
            pnl.ResumeLayout( false );
            ( (ISupportInitialize)( pictureBoxAnimation ) ).EndInit();
            ResumeLayout( false );
        }

        public SplashScreenFinishAnimation() {
            InitializeComponent();

            // The designer starts the form at opacity 0; here it becomes fully visible and the
            // timer starts at once, 3500 ms by default.
            Opacity = 1;
            timerRemove.Start();
        }

        public SplashScreenFinishAnimation( Image animationImage, int animationTime ) {
            InitializeComponent();

            Opacity = 1;

            pictureBoxAnimation.Image = animationImage;
            // Must be at least 1 ms; the Windows Forms timer rejects smaller values with
            // ArgumentOutOfRangeException.
            timerRemove.Interval = animationTime;

            timerRemove.Start();
        }

        /// <summary>
        /// Hides Form.Close, so it runs only when called through a SplashScreenFinishAnimation
        /// reference; Invoke blocks until the UI thread has closed the form.
        /// </summary>
        public void Close() {
            if ( InvokeRequired ) {
                Invoke( new VoidTarget( base.Close ) );
            } else {
                base.Close();
            }
        }

        private void timerRemove_Tick( object sender, EventArgs e ) {
            // The Windows Forms timer ticks on the UI thread, so base.Close can be called directly
            // without the thread check.
            base.Close();
        }
    }
}

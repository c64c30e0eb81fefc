/*
 * Shows a borderless, topmost progress window with an image, a status label, a progress bar and a
 * stop button, and lets other threads drive it. Callers on any thread use the public Set/Update
 * methods. When needed these marshal to the UI thread with BeginInvoke, then run the matching
 * private onUpdate handler. The full constructor subscribes the instance to the static
 * UpdateProgressBarEvent, so raising that event with an UpdateEvent sets the label and advances
 * the bar by StepSize; Dispose removes the subscription. The stop button sets DialogResult to
 * Retry, and dragging on the image panel moves the window.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SmartFiles.Properties;

namespace SmartFiles {
    public class ProgressScreen : Form
    {
        #region Delegates
        /// <summary>
        /// Signature of the static event; handlers receive an untyped object, which
        /// UpdateProgressBar expects to be an UpdateEvent.
        /// </summary>
        public delegate void UpdateHandler(object o);
        /// <summary>
        /// Each delegate here matches one private onUpdate handler so that handler can be passed to
        /// BeginInvoke.
        /// </summary>
        public delegate void myDelegateSetVisibleChangeForm(bool visible);
        public delegate void myDelegateUpdateChangeForm(UpdateEvent e);
        public delegate void myDelegateonUpdateRemoveButtonAnhalten();
        public delegate void myDelegateonUpdateSetOpacity(double opacity);
        public delegate void myDelegateonUpdateSetStepSize(int i);
        public delegate void myDelegateonUpdateSetWindowState(FormWindowState state);
        #endregion

        #region events

        /// <summary>
        /// Static, so one raise reaches every subscribed ProgressScreen without the raiser holding
        /// a reference to any of them.
        /// </summary>
        public static event UpdateHandler UpdateProgressBarEvent;
        #endregion events

        #region variables

        private IContainer components;
        private Label labelScreenText;
        public Button buttonAnhalten;
        private Panel panelImage;
        private ProgressBar progressBarStatus;
    
        /// <summary>
        /// Negated click position inside the panel, stored on mouse-down and added to the cursor's
        /// desktop position while dragging.
        /// </summary>
        private Point _mouseOffset;
        private bool _isMouseDown;
        /// <summary>
        /// Mirrors progressBarStatus.Step; assigned only in the StepSize setter, so the two stay
        /// equal.
        /// </summary>
        private int _stepSize;
        private string[] _args;

        #endregion variables

        #region Constructor/Destructor
        protected override void Dispose( bool disposing ) {
            if ( disposing && components != null ) {
                components.Dispose();
            }
            // The static event would otherwise keep this screen alive and updating.
            UpdateProgressBarEvent -= UpdateProgressBar;
            base.Dispose( disposing );
        }
        #endregion Constructor/Destructor

        #region Windows Form Designer generated code

        /// <summary>
        /// The form's back color equals its TransparencyKey, so the maroon area is see-through and
        /// only the panel's image and controls show; the panel's mouse handlers make the borderless
        /// window draggable.
        /// </summary>
        private void InitializeComponent() {
            var resources = new ComponentResourceManager( typeof( ProgressScreen ) );
            labelScreenText = new Label();
            buttonAnhalten = new Button();
            panelImage = new Panel();
            progressBarStatus = new ProgressBar();
            panelImage.SuspendLayout();
            SuspendLayout();
            // 
            // labelScreenText
            // 
            labelScreenText.AutoSize = true;
            labelScreenText.BackColor = Color.Transparent;
            labelScreenText.Font = new Font( "Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ( (byte)( 0 ) ) );
            labelScreenText.Location = new Point( 31, 91 );
            labelScreenText.Name = "labelScreenText";
            labelScreenText.Size = new Size( 31, 13 );
            labelScreenText.TabIndex = 1;
            labelScreenText.Text = "asdf";
            labelScreenText.UseWaitCursor = true;
            // 
            // buttonAnhalten
            // 
            buttonAnhalten.Location = new Point( 191, 146 );
            buttonAnhalten.Name = "buttonAnhalten";
            buttonAnhalten.Size = new Size( 112, 24 );
            buttonAnhalten.TabIndex = 2;
            buttonAnhalten.Text = "Anhalten";
            buttonAnhalten.UseVisualStyleBackColor = true;
            buttonAnhalten.UseWaitCursor = true;
            buttonAnhalten.Click += buttonAnhalten_Click;
            // 
            // panelImage
            // 
            panelImage.BackColor = Color.Transparent;
            panelImage.BackgroundImage = Resources.lmrologo_simple;
            panelImage.BackgroundImageLayout = ImageLayout.None;
            panelImage.Controls.Add( progressBarStatus );
            panelImage.Controls.Add( buttonAnhalten );
            panelImage.Controls.Add( labelScreenText );
            panelImage.Cursor = Cursors.WaitCursor;
            panelImage.Dock = DockStyle.Fill;
            panelImage.Location = new Point( 0, 0 );
            panelImage.Name = "panelImage";
            panelImage.Size = new Size( 489, 202 );
            panelImage.TabIndex = 3;
            panelImage.UseWaitCursor = true;
            panelImage.MouseMove += panelImage_MouseMove;
            panelImage.MouseDown += panelImage_MouseDown;
            panelImage.MouseUp += panelImage_MouseUp;
            // 
            // progressBarStatus
            // 
            progressBarStatus.BackColor = Color.Snow;
            progressBarStatus.ForeColor = SystemColors.Control;
            progressBarStatus.Location = new Point( 34, 118 );
            progressBarStatus.Name = "progressBarStatus";
            progressBarStatus.Size = new Size( 427, 22 );
            progressBarStatus.TabIndex = 0;
            progressBarStatus.UseWaitCursor = true;
            // 
            // ProgressScreen
            // 
            AutoScaleDimensions = new SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.Maroon;
            BackgroundImageLayout = ImageLayout.Stretch;
            ClientSize = new Size( 489, 202 );
            Controls.Add( panelImage );
            DoubleBuffered = true;
            ForeColor = Color.Black;
            FormBorderStyle = FormBorderStyle.None;
            Icon = ( (Icon)( resources.GetObject( "$this.Icon" ) ) );
            Name = "ProgressScreen";
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "ProgressScreen";
            TopMost = true;
            TransparencyKey = Color.Maroon;
            UseWaitCursor = true;
            panelImage.ResumeLayout( false );
            panelImage.PerformLayout();
            ResumeLayout( false );

        }

        #endregion Windows Form Designer generated code

        #region initialization

        public ProgressScreen()
        {
            InitializeComponent();
        }

        public ProgressScreen(int progressBarStepSize, string[] args, string extension, double opacity)
        {
            InitializeComponent();

            // Any extension other than this one swaps in the larger image and moves the controls
            // to fit it, growing the window from 489x202 to 548x305.
            if (extension != ".drarevio")
            {
                panelImage.BackgroundImage = Resources.progressSmart;
                progressBarStatus.Location = new Point(82, 224);
                buttonAnhalten.Location = new Point(239, 257);
                labelScreenText.Location = new Point(79, 202);
                panelImage.Size = new Size(548, 305);
                ClientSize = new Size(548, 305);
            }

            // Opacity is applied only above 24 bits per pixel, for example on a 32-bit display;
            // otherwise the form keeps its default full opacity.
            if ( Screen.PrimaryScreen.BitsPerPixel > 24 )
            {
                Opacity = opacity;
            }

            _args = args;

            // Goes through the property so the progress bar's Step is set too.
            StepSize = progressBarStepSize;

            // The parameterless constructor does not subscribe, so only screens built here react
            // to the event.
            UpdateProgressBarEvent += UpdateProgressBar;
        }

        #endregion initialization

        #region Methods

        /// <summary>
        /// Does a step on the progress bar.
        /// </summary>
        /// <param name="o">Object of type UpdateEvent</param>
        public void UpdateProgressBar(object o) {
            // Throws InvalidCastException if o is not an UpdateEvent.
            var e = (UpdateEvent) o;

            // BeginInvoke queues the update on the UI thread and returns at once, so the calling
            // thread does not wait for the repaint.
            if (InvokeRequired) {
                var d = new myDelegateUpdateChangeForm( onUpdateChangeForm );
                object[] param = { e };
                BeginInvoke( d, param );
            } else {
                onUpdateChangeForm( e );
            }
        }

        public void SetVisible( bool visible ) {
            // Once the dialog has ended, its handle may be gone: Mono then refuses BeginInvoke.
            if ( InvokeRequired && IsHandleCreated ) {
                var d = new myDelegateSetVisibleChangeForm( onUpdateSetVisible );
                object[] param = { visible };
                BeginInvoke( d, param );
            } else {
                onUpdateSetVisible( visible );
            }

        }

        public void RemoveButtonAnhalten() {
            if ( InvokeRequired ) {
                BeginInvoke( new myDelegateonUpdateRemoveButtonAnhalten( onUpdateRemoveButtonAnhalten ) );
            } else {
                onUpdateRemoveButtonAnhalten();
            }
        }

        public void SetStepSize( int stepSize ) {
            if ( InvokeRequired ) {
                var d = new myDelegateonUpdateSetStepSize( onUpdateSetStepSize );
                object[] param = { stepSize };
                BeginInvoke( d, param );
            } else {
                onUpdateSetStepSize( stepSize );
            }
        }

        public void SetWindowState( FormWindowState state ) {
            if ( InvokeRequired ) {
                var d = new myDelegateonUpdateSetWindowState( onUpdateSetWindowState );
                object[] param = { state };
                BeginInvoke( d, param );
            } else {
                onUpdateSetWindowState( state );
            }
        }

        public void SetOpacity( double opacity ) {
            if ( InvokeRequired ) {
                var d = new myDelegateonUpdateSetOpacity( onUpdateSetOpacity );
                object[] param = { opacity };
                BeginInvoke( d, param );
            } else {
                onUpdateSetOpacity( opacity );
            }
        }

        private void onUpdateSetOpacity( double opacity ) {
            Opacity = opacity;
        }

        private void onUpdateSetWindowState( FormWindowState state ) {
            WindowState = state;
        }

        private void onUpdateSetStepSize( int stepSize ) {
            StepSize = stepSize;
        }

        private void onUpdateSetVisible( bool visible ) {
            Visible = visible;
        }

        private void onUpdateRemoveButtonAnhalten() {
            buttonAnhalten.Enabled = false;
            buttonAnhalten.Visible = false;
        }

        private void onUpdateChangeForm( UpdateEvent e ) {
            labelScreenText.Text = e.ScreenText;
            // PerformStep adds the bar's Step, which StepSize sets, so each event moves the bar by
            // that amount; Update then repaints at once instead of waiting for the message loop.
            progressBarStatus.PerformStep();
            Update();
        }

        private void panelImage_MouseUp( object sender, MouseEventArgs e ) {
            Cursor.Current = Cursors.AppStarting;

            // Set the IsMouseDown flag so we're not dragging anymore.
            if ( e.Button == MouseButtons.Left ) {
                _isMouseDown = false;
            }
        }

        private void panelImage_MouseMove( object sender, MouseEventArgs e ) {
            // Only drag if the mouse was clicked and not released
            if ( _isMouseDown ) {
                // Get the current mouse position from the desktop
                Point mousePos = MousePosition;

                // Modify the desktop coordinates by the mouse to
                // client coordinate difference so that the mouse
                // stays still instead of positioning the top left
                // corner at the mouse position
                mousePos.Offset( _mouseOffset.X, _mouseOffset.Y );

                // Set the form's new location
                Location = mousePos;
            }
        }

        private void panelImage_MouseDown( object sender, MouseEventArgs e ) {
            Cursor.Current = Cursors.SizeAll;

            // Check if the left mouse is now down and store
            // the current position
            if ( e.Button == MouseButtons.Left ) {
                // Calculate the mouse offset against the desktop; the
                // borderless form has no frame to subtract.
                int xOffset = -e.X;
                // Negative offsets, for example click (10,5) gives (-10,-5). Mouse at (500,300)
                // then puts the form at (490,295).
                int yOffset = -e.Y;

                MouseOffset = new Point( xOffset, yOffset );
                _isMouseDown = true;
            }
        }

        #endregion methods

        #region Properties

        public Point MouseOffset {
            get { return _mouseOffset; }
            set { _mouseOffset = value; }
        }

        public bool IsMouseDown {
            get { return _isMouseDown; }
            set { _isMouseDown = value; }
        }

        /// <summary>
        /// StepSize of the progress bar step.
        /// </summary>
        public int StepSize {
            get { return _stepSize; }
            set {
                _stepSize = value;
                progressBarStatus.Step = value;
            }
        }

        public string[] Args {
            get { return _args; }
            set { _args = value; }
        }

        #endregion Properties

        private void buttonAnhalten_Click( object sender, EventArgs e ) {
            // When the form is shown with ShowDialog, setting DialogResult closes it and returns
            // Retry to the caller.
            DialogResult = DialogResult.Retry;
        }
    }
}

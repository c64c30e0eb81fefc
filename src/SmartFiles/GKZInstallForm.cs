/*
 * First-start dialog that asks for a five-digit GKZ and a root drive, picked from the machine's
 * drives or typed in. OK stores both values and closes the dialog only when both checks pass.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace SmartFiles {
    /// <summary>
    /// Erster Start: fragt die GKZ (fünfstellig) und das Stammlaufwerk ab.
    /// </summary>
    public class GKZInstallForm : Form {
        #region Fields

        private IContainer components;
        private Label labelGKZ;
        private TextBox textBoxGKZ;
        private Label labelRootDrive;
        private ComboBox comboBoxRootDrive;
        private Label labelError;
        private Button buttonOK;
        private int _gkz;
        /// <summary>
        /// Stays empty until OK succeeds, just as the GKZ stays 0.
        /// </summary>
        private string _rootDrive = "";
        #endregion Fields

        #region Methods (Initialisierung)
        protected override void Dispose( bool disposing ) {
            if ( disposing && components != null ) {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent() {
            labelGKZ = new Label();
            textBoxGKZ = new TextBox();
            labelRootDrive = new Label();
            comboBoxRootDrive = new ComboBox();
            labelError = new Label();
            buttonOK = new Button();
            SuspendLayout();
            // 
            // labelGKZ
            // 
            labelGKZ.AutoSize = true;
            labelGKZ.Location = new Point( 10, 15 );
            labelGKZ.Name = "labelGKZ";
            labelGKZ.Text = "GKZ:";
            // 
            // textBoxGKZ
            // 
            textBoxGKZ.Location = new Point( 100, 12 );
            textBoxGKZ.MaxLength = 5;
            textBoxGKZ.Name = "textBoxGKZ";
            textBoxGKZ.Size = new Size( 80, 20 );
            textBoxGKZ.TabIndex = 0;
            // 
            // labelRootDrive
            // 
            labelRootDrive.AutoSize = true;
            labelRootDrive.Location = new Point( 10, 45 );
            labelRootDrive.Name = "labelRootDrive";
            labelRootDrive.Text = "Stammlaufwerk:";
            // 
            // comboBoxRootDrive
            // 
            comboBoxRootDrive.Location = new Point( 100, 42 );
            comboBoxRootDrive.Name = "comboBoxRootDrive";
            comboBoxRootDrive.Size = new Size( 180, 21 );
            comboBoxRootDrive.TabIndex = 1;
            // 
            // labelError
            // 
            labelError.AutoSize = true;
            labelError.ForeColor = Color.Red;
            labelError.Location = new Point( 10, 75 );
            labelError.Name = "labelError";
            labelError.Visible = false;
            // 
            // buttonOK
            // 
            buttonOK.Location = new Point( 100, 100 );
            buttonOK.Name = "buttonOK";
            buttonOK.Size = new Size( 100, 25 );
            buttonOK.TabIndex = 2;
            buttonOK.Text = "OK";
            buttonOK.UseVisualStyleBackColor = true;
            buttonOK.Click += buttonOK_Click;
            // 
            // GKZInstallForm
            // 
            AcceptButton = buttonOK;
            AutoScaleDimensions = new SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size( 300, 140 );
            Controls.Add( labelGKZ );
            Controls.Add( textBoxGKZ );
            Controls.Add( labelRootDrive );
            Controls.Add( comboBoxRootDrive );
            Controls.Add( labelError );
            Controls.Add( buttonOK );
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = Properties.Resources.SMART1;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "GKZInstallForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "SmartFiles einrichten";
            TopMost = true;
            ResumeLayout( false );
            PerformLayout();
        }

        #endregion Methods (Initialisierung)

        public GKZInstallForm() {
            InitializeComponent();
            // Lists every drive root the system reports, such as "C:\". The combo box keeps its
            // default editable style, so other text can still be typed.
            foreach ( DriveInfo drive in DriveInfo.GetDrives() ) {
                comboBoxRootDrive.Items.Add( drive.Name );
            }
        }

        /// <summary>
        /// Die eingegebene GKZ.
        /// </summary>
        public int GKZ {
            get { return _gkz; }
        }

        /// <summary>
        /// Das gewählte Stammlaufwerk.
        /// </summary>
        public string RootDrive {
            get { return _rootDrive; }
        }

        /// <summary>
        /// Eine GKZ ist eine positive Zahl mit genau fünf Stellen, wie Program sie beim Start prüft.
        /// </summary>
        internal static bool TryParseGKZ( string text, out int gkz ) {
            // Accepts exactly 10000 to 99999. "01234" parses to 1234 and fails on length, "-1234"
            // fails on sign, and empty or non-numeric text fails to parse. EnterGKZForm applies
            // the same rule.
            return int.TryParse( text, out gkz ) && gkz > 0 && gkz.ToString().Length == 5;
        }

        /// <summary>
        /// The GKZ is checked before the drive, and the one red label shows whichever message fails
        /// first. The fields change only when both checks pass; setting DialogResult then closes
        /// the modal dialog.
        /// </summary>
        private void buttonOK_Click( object sender, EventArgs e ) {
            int gkz;
            if ( !TryParseGKZ( textBoxGKZ.Text, out gkz ) ) {
                labelError.Text = "Die GKZ muss eine fünfstellige Zahl sein!";
                labelError.Visible = true;
                return;
            }
            if ( comboBoxRootDrive.Text.Trim().Length == 0 ) {
                labelError.Text = "Bitte geben sie das Stammlaufwerk an!";
                labelError.Visible = true;
                return;
            }
            _gkz = gkz;
            _rootDrive = comboBoxRootDrive.Text.Trim();
            DialogResult = DialogResult.OK;
        }
    }
}

/*
 * Shows a small fixed-size, topmost login dialog that checks the entered password against a
 * constant hash and, on success, opens a second dialog that asks for a code. The caller reads
 * DialogResult and, when it is OK, the GKZ property, which holds the code copied from that second
 * dialog. The form closes itself only by setting DialogResult, which ends it when it is shown with
 * ShowDialog.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Solrivex.Security.Cryptography;

namespace SmartFiles {
    public class AdminPasswortForm : Form {
        #region Fields

        private IContainer components;
        private Label labelPasswordFalse;
        private Button buttonAnmelden;
        private Label labelPasswort;
        private TextBox textBoxPasswort;
        private PictureBox pictureBoxPassword;
        private int _gkz;
        #endregion Fields

        #region Methods (Initialisierung)
        protected override void Dispose( bool disposing ) {
            if ( disposing && components != null ) {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent() {
            var resources = new ComponentResourceManager(typeof(AdminPasswortForm));
            labelPasswordFalse = new Label();
            buttonAnmelden = new Button();
            labelPasswort = new Label();
            textBoxPasswort = new TextBox();
            pictureBoxPassword = new PictureBox();
            ( (ISupportInitialize)( pictureBoxPassword ) ).BeginInit();
            SuspendLayout();
            // 
            // labelPasswordFalse
            // 
            labelPasswordFalse.AutoSize = true;
            labelPasswordFalse.Font = new Font( "Microsoft Sans Serif", 12.25F, FontStyle.Regular, GraphicsUnit.Point, ( (byte)( 0 ) ) );
            labelPasswordFalse.ForeColor = Color.Red;
            labelPasswordFalse.Location = new Point( 80, 8 );
            labelPasswordFalse.Name = "labelPasswordFalse";
            labelPasswordFalse.Size = new Size( 134, 20 );
            labelPasswordFalse.TabIndex = 9;
            labelPasswordFalse.Text = "Passwort falsch!";
            labelPasswordFalse.Visible = false;
            // 
            // buttonAnmelden
            // 
            buttonAnmelden.Location = new Point(84, 68);
            buttonAnmelden.Name = "buttonAnmelden";
            buttonAnmelden.Size = new Size(118, 25);
            buttonAnmelden.TabIndex = 7;
            buttonAnmelden.Text = "Anmelden";
            buttonAnmelden.UseVisualStyleBackColor = true;
            buttonAnmelden.Click += buttonAnmelden_Click;
            // 
            // labelPasswort
            // 
            labelPasswort.AutoSize = true;
            labelPasswort.Location = new Point(10, 35);
            labelPasswort.Name = "labelPasswort";
            labelPasswort.Size = new Size(53, 13);
            labelPasswort.TabIndex = 8;
            labelPasswort.Text = "Passwort:";
            // 
            // textBoxPasswort
            // 
            textBoxPasswort.Location = new Point(69, 32);
            textBoxPasswort.Name = "textBoxPasswort";
            textBoxPasswort.PasswordChar = '*';
            textBoxPasswort.Size = new Size(154, 20);
            textBoxPasswort.TabIndex = 6;
            // 
            // pictureBoxPassword
            // 
            pictureBoxPassword.Image = Properties.Resources.Password;
            pictureBoxPassword.Location = new Point(233, 22);
            pictureBoxPassword.Name = "pictureBoxPassword";
            pictureBoxPassword.Size = new Size(50, 49);
            pictureBoxPassword.TabIndex = 10;
            pictureBoxPassword.TabStop = false;
            // 
            // AdminPasswortForm
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(292, 105);
            Controls.Add(pictureBoxPassword);
            Controls.Add(labelPasswordFalse);
            Controls.Add(buttonAnmelden);
            Controls.Add(labelPasswort);
            Controls.Add(textBoxPasswort);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = ( (Icon)( resources.GetObject( "$this.Icon" ) ) );
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "AdminPasswortForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Administratoren Login";
            TopMost = true;
            ( (ISupportInitialize)( pictureBoxPassword ) ).EndInit();
            ResumeLayout( false );
            PerformLayout();

        }

        #endregion Methods (Initialisierung)

        public AdminPasswortForm() {
            InitializeComponent();
        }

        /// <summary>
        /// Stays 0 unless the login succeeds and the code dialog returns OK.
        /// </summary>
        public int GKZ {
            get { return _gkz; }
            set { _gkz = value; }
        }

        private void buttonAnmelden_Click( object sender, EventArgs e ) {
            const string hash = "<ADMIN_PASSWORD_HASH>";
            
            // Wrong passwords only reveal the error label, which stays shown. The form stays open
            // for unlimited retries.
            if ( SimpleHasherWithSalt.VerifyHash( textBoxPasswort.Text, hash ) ) {
                // The login form is hidden while the code dialog is open.
                Visible = false;
                var enterGkzForm = new EnterGKZForm();
                // ShowDialog blocks until the code dialog closes, so its DialogResult and GKZ are
                // read only after the user has finished.
                enterGkzForm.ShowDialog();
                if ( enterGkzForm.DialogResult == DialogResult.OK ) {
                    _gkz = enterGkzForm.GKZ;
                    // When this form was shown with ShowDialog, setting DialogResult closes it,
                    // even though it is already hidden.
                    DialogResult = DialogResult.OK;
                } else {
                    // Any result other than OK from the code dialog ends the login as Abort, and
                    // GKZ stays unchanged.
                    DialogResult = DialogResult.Abort;
                }
                // A form shown with ShowDialog is not disposed when it closes, so it is released
                // here on both paths.
                enterGkzForm.Dispose();
            } else {
                labelPasswordFalse.Visible = true;
            }
        }
    }
}

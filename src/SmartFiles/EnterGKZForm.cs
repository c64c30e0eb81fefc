/*
 * Shows a small modal dialog that asks for a new five-digit GKZ. OK checks the text with
 * GKZInstallForm.TryParseGKZ and closes the dialog only when the input is valid. Abbrechen closes
 * it through the form's CancelButton without changing the stored value.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SmartFiles {
    /// <summary>
    /// Fragt eine neue GKZ (fünfstellig) ab; schließt mit OK oder Abbrechen.
    /// </summary>
    public class EnterGKZForm : Form {
        #region Fields

        private IContainer components;
        private Label labelGKZ;
        private TextBox textBoxGKZ;
        private Label labelError;
        private Button buttonOK;
        private Button buttonCancel;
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
            labelGKZ = new Label();
            textBoxGKZ = new TextBox();
            labelError = new Label();
            buttonOK = new Button();
            buttonCancel = new Button();
            SuspendLayout();
            // 
            // labelGKZ
            // 
            labelGKZ.AutoSize = true;
            labelGKZ.Location = new Point( 10, 15 );
            labelGKZ.Name = "labelGKZ";
            labelGKZ.Text = "Neue GKZ:";
            // 
            // textBoxGKZ
            // 
            textBoxGKZ.Location = new Point( 90, 12 );
            textBoxGKZ.MaxLength = 5;
            textBoxGKZ.Name = "textBoxGKZ";
            textBoxGKZ.Size = new Size( 80, 20 );
            textBoxGKZ.TabIndex = 0;
            // 
            // labelError
            // 
            labelError.AutoSize = true;
            labelError.ForeColor = Color.Red;
            labelError.Location = new Point( 10, 40 );
            labelError.Name = "labelError";
            labelError.Text = "Die GKZ muss eine fünfstellige Zahl sein!";
            labelError.Visible = false;
            // 
            // buttonOK
            // 
            buttonOK.Location = new Point( 40, 65 );
            buttonOK.Name = "buttonOK";
            buttonOK.Size = new Size( 90, 25 );
            buttonOK.TabIndex = 1;
            buttonOK.Text = "OK";
            buttonOK.UseVisualStyleBackColor = true;
            buttonOK.Click += buttonOK_Click;
            // 
            // buttonCancel
            // 
            buttonCancel.DialogResult = DialogResult.Cancel;
            buttonCancel.Location = new Point( 140, 65 );
            buttonCancel.Name = "buttonCancel";
            buttonCancel.Size = new Size( 90, 25 );
            buttonCancel.TabIndex = 2;
            buttonCancel.Text = "Abbrechen";
            buttonCancel.UseVisualStyleBackColor = true;
            // 
            // EnterGKZForm
            // 
            AcceptButton = buttonOK;
            CancelButton = buttonCancel;
            AutoScaleDimensions = new SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size( 270, 100 );
            Controls.Add( labelGKZ );
            Controls.Add( textBoxGKZ );
            Controls.Add( labelError );
            Controls.Add( buttonOK );
            Controls.Add( buttonCancel );
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = Properties.Resources.SMART1;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "EnterGKZForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "GKZ ändern";
            TopMost = true;
            ResumeLayout( false );
            PerformLayout();
        }

        #endregion Methods (Initialisierung)

        public EnterGKZForm() {
            InitializeComponent();
        }

        /// <summary>
        /// Die eingegebene GKZ.
        /// </summary>
        public int GKZ {
            get { return _gkz; }
        }

        /// <summary>
        /// On bad input DialogResult is left unset, so the dialog stays open and the hidden red
        /// message appears. GKZ keeps its previous value, which is 0 for a new form.
        /// </summary>
        private void buttonOK_Click( object sender, EventArgs e ) {
            int gkz;
            if ( !GKZInstallForm.TryParseGKZ( textBoxGKZ.Text, out gkz ) ) {
                labelError.Visible = true;
                return;
            }
            _gkz = gkz;
            DialogResult = DialogResult.OK;
        }
    }
}

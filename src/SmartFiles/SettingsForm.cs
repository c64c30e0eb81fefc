/*
 * Edits the settings read from the settings file named in the configuration and writes them back
 * only when Speichern is pressed. The constructor loads the file and fills the controls. The
 * opacity and GKZ buttons open child dialogs that change the in-memory _settings object.
 * ShowValues refreshes both labels and enables the animation controls according to the current
 * checkboxes. Saving copies the control values into _settings, writes the file and closes the
 * dialog with OK. Abbrechen closes with Cancel, and nothing is written.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SmartFilesCommon;

namespace SmartFiles {
    /// <summary>
    /// Zeigt die Einstellungen aus der Einstellungsdatei der Konfiguration an und speichert sie:
    /// Transparenz, Abschluss-Animation, Lizenzschlüssel und GKZ.
    /// </summary>
    public class SettingsForm : Form {
        #region Fields

        private IContainer components;
        private Label labelOpacity;
        private Button buttonOpacity;
        private CheckBox checkBoxFinishAnimation;
        private RadioButton radioButtonDefaultAnimation;
        private RadioButton radioButtonUserAnimation;
        private TextBox textBoxUserAnimationPath;
        private Button buttonUserAnimationPath;
        private Label labelAnimationTime;
        private NumericUpDown numericUpDownAnimationTime;
        private Label labelLicenseKeys;
        private TextBox textBoxLicenseKeys;
        private Label labelGKZ;
        private Button buttonGKZ;
        private Button buttonSave;
        private Button buttonCancel;
        private OpenFileDialog openFileDialog;
        /// <summary>
        /// Path of the settings file, taken from the configuration in the constructor;
        /// buttonSave_Click writes to the same path.
        /// </summary>
        private string _settingsFile;
        /// <summary>
        /// In-memory settings. The opacity and GKZ dialogs change it at once, but nothing reaches
        /// disk until buttonSave_Click runs.
        /// </summary>
        private SmartFilesSettings _settings;
        #endregion Fields

        #region Methods (Initialisierung)
        protected override void Dispose( bool disposing ) {
            if ( disposing && components != null ) {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent() {
            labelOpacity = new Label();
            buttonOpacity = new Button();
            checkBoxFinishAnimation = new CheckBox();
            radioButtonDefaultAnimation = new RadioButton();
            radioButtonUserAnimation = new RadioButton();
            textBoxUserAnimationPath = new TextBox();
            buttonUserAnimationPath = new Button();
            labelAnimationTime = new Label();
            numericUpDownAnimationTime = new NumericUpDown();
            labelLicenseKeys = new Label();
            textBoxLicenseKeys = new TextBox();
            labelGKZ = new Label();
            buttonGKZ = new Button();
            buttonSave = new Button();
            buttonCancel = new Button();
            openFileDialog = new OpenFileDialog();
            ( (ISupportInitialize)( numericUpDownAnimationTime ) ).BeginInit();
            SuspendLayout();
            // 
            // labelOpacity
            // 
            labelOpacity.AutoSize = true;
            labelOpacity.Location = new Point( 10, 15 );
            labelOpacity.Name = "labelOpacity";
            // 
            // buttonOpacity
            // 
            buttonOpacity.Location = new Point( 200, 10 );
            buttonOpacity.Name = "buttonOpacity";
            buttonOpacity.Size = new Size( 150, 23 );
            buttonOpacity.Text = "Transparenz ändern...";
            buttonOpacity.UseVisualStyleBackColor = true;
            buttonOpacity.Click += buttonOpacity_Click;
            // 
            // checkBoxFinishAnimation
            // 
            checkBoxFinishAnimation.AutoSize = true;
            checkBoxFinishAnimation.Location = new Point( 10, 45 );
            checkBoxFinishAnimation.Name = "checkBoxFinishAnimation";
            checkBoxFinishAnimation.Text = "Abschluss-Animation anzeigen";
            checkBoxFinishAnimation.CheckedChanged += animation_Changed;
            // 
            // radioButtonDefaultAnimation
            // 
            radioButtonDefaultAnimation.AutoSize = true;
            radioButtonDefaultAnimation.Location = new Point( 30, 70 );
            radioButtonDefaultAnimation.Name = "radioButtonDefaultAnimation";
            radioButtonDefaultAnimation.Text = "Standard-Animation";
            radioButtonDefaultAnimation.CheckedChanged += animation_Changed;
            // 
            // radioButtonUserAnimation
            // 
            radioButtonUserAnimation.AutoSize = true;
            radioButtonUserAnimation.Location = new Point( 30, 95 );
            radioButtonUserAnimation.Name = "radioButtonUserAnimation";
            radioButtonUserAnimation.Text = "Eigenes Bild:";
            radioButtonUserAnimation.CheckedChanged += animation_Changed;
            // 
            // textBoxUserAnimationPath
            // 
            textBoxUserAnimationPath.Location = new Point( 130, 94 );
            textBoxUserAnimationPath.Name = "textBoxUserAnimationPath";
            textBoxUserAnimationPath.Size = new Size( 190, 20 );
            // 
            // buttonUserAnimationPath
            // 
            buttonUserAnimationPath.Location = new Point( 325, 93 );
            buttonUserAnimationPath.Name = "buttonUserAnimationPath";
            buttonUserAnimationPath.Size = new Size( 25, 22 );
            buttonUserAnimationPath.Text = "...";
            buttonUserAnimationPath.UseVisualStyleBackColor = true;
            buttonUserAnimationPath.Click += buttonUserAnimationPath_Click;
            // 
            // labelAnimationTime
            // 
            labelAnimationTime.AutoSize = true;
            labelAnimationTime.Location = new Point( 48, 122 );
            labelAnimationTime.Name = "labelAnimationTime";
            labelAnimationTime.Text = "Anzeigedauer (ms):";
            // 
            // numericUpDownAnimationTime
            // 
            numericUpDownAnimationTime.Increment = 500;
            numericUpDownAnimationTime.Location = new Point( 170, 120 );
            numericUpDownAnimationTime.Maximum = 60000;
            numericUpDownAnimationTime.Minimum = 1;
            numericUpDownAnimationTime.Name = "numericUpDownAnimationTime";
            numericUpDownAnimationTime.Size = new Size( 80, 20 );
            numericUpDownAnimationTime.Value = 3500;
            // 
            // labelLicenseKeys
            // 
            labelLicenseKeys.AutoSize = true;
            labelLicenseKeys.Location = new Point( 10, 155 );
            labelLicenseKeys.Name = "labelLicenseKeys";
            labelLicenseKeys.Text = "Lizenzschlüssel (einer je Zeile):";
            // 
            // textBoxLicenseKeys
            // 
            textBoxLicenseKeys.Location = new Point( 10, 175 );
            textBoxLicenseKeys.Multiline = true;
            textBoxLicenseKeys.Name = "textBoxLicenseKeys";
            textBoxLicenseKeys.ScrollBars = ScrollBars.Vertical;
            textBoxLicenseKeys.Size = new Size( 340, 70 );
            // 
            // labelGKZ
            // 
            labelGKZ.AutoSize = true;
            labelGKZ.Location = new Point( 10, 260 );
            labelGKZ.Name = "labelGKZ";
            // 
            // buttonGKZ
            // 
            buttonGKZ.Location = new Point( 200, 255 );
            buttonGKZ.Name = "buttonGKZ";
            buttonGKZ.Size = new Size( 150, 23 );
            buttonGKZ.Text = "GKZ ändern...";
            buttonGKZ.UseVisualStyleBackColor = true;
            buttonGKZ.Click += buttonGKZ_Click;
            // 
            // buttonSave
            // 
            buttonSave.Location = new Point( 150, 295 );
            buttonSave.Name = "buttonSave";
            buttonSave.Size = new Size( 95, 25 );
            buttonSave.Text = "Speichern";
            buttonSave.UseVisualStyleBackColor = true;
            buttonSave.Click += buttonSave_Click;
            // 
            // buttonCancel
            // 
            buttonCancel.DialogResult = DialogResult.Cancel;
            buttonCancel.Location = new Point( 255, 295 );
            buttonCancel.Name = "buttonCancel";
            buttonCancel.Size = new Size( 95, 25 );
            buttonCancel.Text = "Abbrechen";
            buttonCancel.UseVisualStyleBackColor = true;
            // 
            // openFileDialog
            // 
            openFileDialog.Filter = "Bilder|*.gif;*.png;*.jpg;*.bmp|Alle Dateien|*.*";
            openFileDialog.Title = "Animation auswählen";
            // 
            // SettingsForm
            // 
            AcceptButton = buttonSave;
            CancelButton = buttonCancel;
            AutoScaleDimensions = new SizeF( 6F, 13F );
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size( 362, 332 );
            Controls.AddRange( new Control[] { labelOpacity, buttonOpacity, checkBoxFinishAnimation, radioButtonDefaultAnimation,
                radioButtonUserAnimation, textBoxUserAnimationPath, buttonUserAnimationPath, labelAnimationTime,
                numericUpDownAnimationTime, labelLicenseKeys, textBoxLicenseKeys, labelGKZ, buttonGKZ, buttonSave, buttonCancel } );
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = Properties.Resources.SMART1;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SettingsForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "SmartFiles Einstellungen";
            TopMost = true;
            ( (ISupportInitialize)( numericUpDownAnimationTime ) ).EndInit();
            ResumeLayout( false );
            PerformLayout();
        }

        #endregion Methods (Initialisierung)

        /// <summary>
        /// _settings must be loaded before any Checked property is set below, because
        /// CheckedChanged runs animation_Changed, which calls ShowValues, and ShowValues reads
        /// _settings.
        /// </summary>
        public SettingsForm() {
            InitializeComponent();

            _settingsFile = Program.LoadConfiguration().SmartFilesSettingsFile;
            _settings = Program.LoadSettings( _settingsFile );

            checkBoxFinishAnimation.Checked = _settings.ShowFinishAnimation;
            radioButtonDefaultAnimation.Checked = _settings.ShowDefaultAnimation;
            // The two radio buttons always get opposite values, so exactly one animation source is
            // selected.
            radioButtonUserAnimation.Checked = !_settings.ShowDefaultAnimation;
            textBoxUserAnimationPath.Text = _settings.UserAnimationPath;
            // The stored time is clamped into the control's range of 1 to 60000, because
            // NumericUpDown.Value throws outside it. For example, 0 becomes 1 and 90000 becomes
            // 60000.
            numericUpDownAnimationTime.Value = Math.Max( numericUpDownAnimationTime.Minimum, Math.Min( numericUpDownAnimationTime.Maximum, _settings.UserAnimationTime ) );
            if ( _settings.ListLicenseKeys != null ) {
                foreach ( LicenseKey key in _settings.ListLicenseKeys ) {
                    textBoxLicenseKeys.AppendText( key.Key + Environment.NewLine );
                }
            }
            ShowValues();
        }

        /// <summary>
        /// Stored opacity 0.75 shows as "Transparenz: 75 %". The radio buttons are enabled only
        /// while the animation checkbox is on. The path box, browse button and time field also need
        /// the user-image option selected.
        /// </summary>
        private void ShowValues() {
            labelOpacity.Text = string.Format( "Transparenz: {0} %", Convert.ToInt32( _settings.Opacity * 100 ) );
            labelGKZ.Text = string.Format( "GKZ: {0}", _settings.GKZ );
            radioButtonDefaultAnimation.Enabled = radioButtonUserAnimation.Enabled = checkBoxFinishAnimation.Checked;
            textBoxUserAnimationPath.Enabled = buttonUserAnimationPath.Enabled = numericUpDownAnimationTime.Enabled =
                checkBoxFinishAnimation.Checked && radioButtonUserAnimation.Checked;
        }

        private void animation_Changed( object sender, EventArgs e ) {
            ShowValues();
        }

        /// <summary>
        /// The dialog starts at the current opacity, which must be between 0.3 and 1.0 for
        /// OpacityForm. Only an OK result copies the new value back.
        /// </summary>
        private void buttonOpacity_Click( object sender, EventArgs e ) {
            using ( OpacityForm opacityForm = new OpacityForm( _settings.Opacity ) ) {
                if ( opacityForm.ShowDialog() == DialogResult.OK ) {
                    _settings.Opacity = opacityForm.Opacity;
                    ShowValues();
                }
            }
        }

        private void buttonUserAnimationPath_Click( object sender, EventArgs e ) {
            if ( openFileDialog.ShowDialog() == DialogResult.OK ) {
                textBoxUserAnimationPath.Text = openFileDialog.FileName;
            }
        }

        private void buttonGKZ_Click( object sender, EventArgs e ) {
            using ( AdminPasswortForm adminForm = new AdminPasswortForm() ) {
                if ( adminForm.ShowDialog() == DialogResult.OK ) {
                    _settings.GKZ = adminForm.GKZ;
                    ShowValues();
                }
            }
        }

        /// <summary>
        /// The license list is rebuilt from the text box lines. Each line is trimmed and empty
        /// lines are dropped, so "  AB12 " plus a blank line gives one key, "AB12".
        /// </summary>
        private void buttonSave_Click( object sender, EventArgs e ) {
            _settings.ShowFinishAnimation = checkBoxFinishAnimation.Checked;
            _settings.ShowDefaultAnimation = radioButtonDefaultAnimation.Checked;
            _settings.UserAnimationPath = textBoxUserAnimationPath.Text;
            _settings.UserAnimationTime = Convert.ToInt32( numericUpDownAnimationTime.Value );
            _settings.ListLicenseKeys = new List<LicenseKey>();
            foreach ( string line in textBoxLicenseKeys.Lines ) {
                if ( line.Trim().Length > 0 ) {
                    _settings.ListLicenseKeys.Add( new LicenseKey { Key = line.Trim() } );
                }
            }
            SmartFilesSettings.SaveToXML( _settingsFile, _settings );
            // Setting DialogResult closes the modal form; it is set only after SaveToXML has
            // returned.
            DialogResult = DialogResult.OK;
        }
    }
}

/*
 * Shows an exception in a dialog built on a separate static Form, not on this class. Show creates
 * that Form, and the constructor calls InitializeComponent to fill it with the message label,
 * buttons and details text. The details button switches the window between a short and a tall
 * fixed height. The save button writes the details to a text file. After the modal dialog closes,
 * Show releases the form, its image and the save dialog.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.IO;


namespace Solrivex.ExceptionHandling
{
	public class ExceptionForm
	{
		private SaveFileDialog saveFileDialog;
		private SplitContainer splitContainer;
		private PictureBox pictureBoxErrorImage;
		private Button buttonSave;
		private Button buttonDetails;
		private Button buttonOK;
		/// <summary>
		/// True while the window is at its tall height with the details text visible; only
		/// buttonDetails_Click flips it.
		/// </summary>
		private bool _detailsShown = false;
		private Label labelExceptionMessage;
		/// <summary>
		/// The dialog window that InitializeComponent and every handler work on; Show must set it
		/// before constructing ExceptionForm.
		/// </summary>
		private static Form _exceptionFormular;
		private TextBox textBoxDetails;

            /// <summary>
            /// Das Form
            /// </summary>
		private ExceptionForm()
		{
		}

            /// <summary>
            /// Baut das Formular auf und füllt Meldung und Details
            /// </summary>
            /// <param name="exc">exc</param>
		private ExceptionForm(Exception exc)
		{
			this.InitializeComponent();
			this.labelExceptionMessage.Text = exc.Message;
			// Details list the message and time, then the chain of messages innermost first, then
			// the stack trace.
			this.textBoxDetails.Text = ExceptionFormatter.FormatException(exc);
		}

            /// <summary>
            /// öffnet Fehler-Formular
            /// </summary>
            /// <param name="exc">Exception</param>
            /// <param name="caption">Fenster-Name</param>
		public static void Show(Exception exc, string caption)
		{
			_exceptionFormular = new Form();
			// Must follow the Form creation above, since InitializeComponent writes into
			// _exceptionFormular.
			ExceptionForm exceptionForm = new ExceptionForm(exc);
			_exceptionFormular.Text = caption;
			// Modal; returns once buttonOK closes the form, which is then released with its
			// controls, image and save dialog.
			_exceptionFormular.ShowDialog();
			// Read before the form is disposed, then disposed on its own.
			Image errorImage = exceptionForm.pictureBoxErrorImage.Image;
			_exceptionFormular.Dispose();
			errorImage.Dispose();
			exceptionForm.saveFileDialog.Dispose();
		}

            /// <summary>
            /// Größe des Form wird festgelegt...
            /// </summary>
            /// <param name="sender">sender</param>
            /// <param name="e">EventArgs</param>
		private void ExceptionForm_Load(object sender, EventArgs e)
		{
			// Equal minimum and maximum sizes lock the window at height 129, which shows only the
			// upper panel.
			_exceptionFormular.Size = new Size(502, 129);
			_exceptionFormular.MinimumSize = new Size(502, 129);
			_exceptionFormular.MaximumSize = new Size(502, 129);
		}
		
            /// <summary>
            /// zeigt Details des Fehlers...
            /// </summary>
		private void buttonDetails_Click(object sender, EventArgs e)
		{
			// First click: height 129 becomes 324, showing the details text, and the button reads
			// "Details <<". Next click: back to 129.
			if (!_detailsShown)
			{
				_exceptionFormular.Size = new Size(502, 324);
				_exceptionFormular.MinimumSize = new Size(502, 324);
				_exceptionFormular.MaximumSize = new Size(502, 324);
				buttonDetails.Text = "Details <<";
				_detailsShown = true;
			}
			else
			{
				_exceptionFormular.Size = new Size(502, 129);
				_exceptionFormular.MinimumSize = new Size(502, 129);
				_exceptionFormular.MaximumSize = new Size(502, 129);
				buttonDetails.Text = "Details >>";
				_detailsShown = false;
			}
		}
		
            /// <summary>
            /// speichert die Details der Exception in eine Textdatei
            /// </summary>
		private void buttonSave_Click(object sender, EventArgs e)
		{
			if (saveFileDialog.ShowDialog() == DialogResult.OK )
			{   
				try
				{
					// A write error goes to ExceptionHandler with AbortIgnore; its result is not
					// used, so the dialog stays open.
					System.IO.File.WriteAllText(saveFileDialog.FileName, textBoxDetails.Text);	
				}
				catch (Exception exc)
                {
					ExceptionHandler.HandleException(exc, ExceptionHandlerOptions.AbortIgnore);
                }
			}
		}
		
            /// <summary>
            /// Form wird geschlossen...
            /// </summary>
		private void buttonOK_Click(object sender, EventArgs e)
		{
			_exceptionFormular.Close();
		}

            /// <summary>
            /// Das Fehler-Formular wird aufgezogen
            /// </summary>
		private void InitializeComponent()
		{
			this.saveFileDialog = new System.Windows.Forms.SaveFileDialog();
			this.splitContainer = new System.Windows.Forms.SplitContainer();
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonDetails = new System.Windows.Forms.Button();
			this.buttonSave = new System.Windows.Forms.Button();
			this.labelExceptionMessage = new System.Windows.Forms.Label();
			this.pictureBoxErrorImage = new System.Windows.Forms.PictureBox();
			this.textBoxDetails = new System.Windows.Forms.TextBox();
			this.splitContainer.Panel1.SuspendLayout();
			this.splitContainer.Panel2.SuspendLayout();
			this.splitContainer.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxErrorImage)).BeginInit();
			_exceptionFormular.SuspendLayout();
			// 
			// saveFileDialog
			// 
			this.saveFileDialog.DefaultExt = "txt";
			this.saveFileDialog.FileName = "Exception";
			this.saveFileDialog.Filter = "Textdokumente (.txt)|*.txt";
			this.saveFileDialog.InitialDirectory = "C:\\";
			this.saveFileDialog.Title = "Speichern unter...";
			// 
			// splitContainer
			// 
			this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainer.IsSplitterFixed = true;
			this.splitContainer.Location = new System.Drawing.Point(0, 0);
			this.splitContainer.MaximumSize = new System.Drawing.Size(494, 290);
			this.splitContainer.MinimumSize = new System.Drawing.Size(494, 290);
			this.splitContainer.Name = "splitContainer";
			this.splitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
			// 
			// splitContainer.Panel1
			// 
			this.splitContainer.Panel1.Controls.Add(this.labelExceptionMessage);
			this.splitContainer.Panel1.Controls.Add(this.buttonSave);
			this.splitContainer.Panel1.Controls.Add(this.buttonDetails);
			this.splitContainer.Panel1.Controls.Add(this.buttonOK);
			this.splitContainer.Panel1.Controls.Add(this.pictureBoxErrorImage);
			// 
			// splitContainer.Panel2
			// 
			this.splitContainer.Panel2.Controls.Add(this.textBoxDetails);
			this.splitContainer.Size = new System.Drawing.Size(494, 290);
			this.splitContainer.SplitterDistance = 94;
			this.splitContainer.TabIndex = 0;
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(392, 10);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(90, 23);
			this.buttonOK.TabIndex = 1;
			this.buttonOK.Text = "Schließen";
			this.buttonOK.UseVisualStyleBackColor = true;
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// buttonDetails
			// 
			this.buttonDetails.Location = new System.Drawing.Point(392, 68);
			this.buttonDetails.Name = "buttonDetails";
			this.buttonDetails.Size = new System.Drawing.Size(90, 23);
			this.buttonDetails.TabIndex = 2;
			this.buttonDetails.Text = "Details >>";
			this.buttonDetails.UseVisualStyleBackColor = true;
			this.buttonDetails.Click += new System.EventHandler(this.buttonDetails_Click);
			// 
			// buttonSave
			// 
			this.buttonSave.Location = new System.Drawing.Point(392, 39);
			this.buttonSave.Name = "buttonSave";
			this.buttonSave.Size = new System.Drawing.Size(90, 23);
			this.buttonSave.TabIndex = 3;
			this.buttonSave.Text = "Speichern ...";
			this.buttonSave.UseVisualStyleBackColor = true;
			this.buttonSave.Click += new System.EventHandler(this.buttonSave_Click);
			// 
			// labelExceptionMessage
			// 
			this.labelExceptionMessage.Location = new System.Drawing.Point(69, 25);
			this.labelExceptionMessage.Name = "labelExceptionMessage";
			this.labelExceptionMessage.Size = new System.Drawing.Size(317, 52);
			this.labelExceptionMessage.TabIndex = 4;
			this.labelExceptionMessage.Text = "Exception.Message";
			// 
			// pictureBoxErrorImage
			// 
			this.pictureBoxErrorImage.Image = global::Solrivex.ExceptionHandling.Properties.Resources.ErrorImage;
			this.pictureBoxErrorImage.Location = new System.Drawing.Point(12, 16);
			this.pictureBoxErrorImage.Name = "pictureBoxErrorImage";
			this.pictureBoxErrorImage.Size = new System.Drawing.Size(40, 46);
			this.pictureBoxErrorImage.TabIndex = 0;
			this.pictureBoxErrorImage.TabStop = false;
			// 
			// textBoxDetails
			// 
			this.textBoxDetails.Location = new System.Drawing.Point(10, 3);
			this.textBoxDetails.Multiline = true;
			this.textBoxDetails.Name = "textBoxDetails";
			this.textBoxDetails.ReadOnly = true;
			this.textBoxDetails.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.textBoxDetails.Size = new System.Drawing.Size(472, 178);
			this.textBoxDetails.TabIndex = 0;
			this.textBoxDetails.Text = "Exception.InnerException.Message *";
			// 
			// _exceptionFormular
			// 
			_exceptionFormular.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			_exceptionFormular.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			_exceptionFormular.ClientSize = new System.Drawing.Size(494, 290);
			_exceptionFormular.ControlBox = false;
			_exceptionFormular.Controls.Add(this.splitContainer);
			_exceptionFormular.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			_exceptionFormular.MaximizeBox = false;
			_exceptionFormular.MinimizeBox = false;
			_exceptionFormular.Name = "ExceptionForm";
			_exceptionFormular.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			_exceptionFormular.Text = "ExceptionForm";
			_exceptionFormular.TopMost = true;
			_exceptionFormular.Load += new System.EventHandler(this.ExceptionForm_Load);
			this.splitContainer.Panel1.ResumeLayout(false);
			this.splitContainer.Panel2.ResumeLayout(false);
			this.splitContainer.Panel2.PerformLayout();
			this.splitContainer.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxErrorImage)).EndInit();
			_exceptionFormular.ResumeLayout(false);
		}
	}
}

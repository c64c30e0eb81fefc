using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SmartFilesCommon;

namespace SmartFiles
{
  partial class SelectFileForm
  {

    /// <summary>
    /// Benötigte Designervariable.
    /// </summary>
    private IContainer components = null;

    /// <summary>
    /// Die verwendeten Ressourcen bereinigen.
    /// </summary>
    /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Erforderliche Methode für Designerunterstützung.
    /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
    /// </summary>
    private void InitializeComponent()
    {
      ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof(SelectFileForm));
      this.buttonOpen = new Button();
      this.buttonCancel = new Button();
      this.listViewFiles = new ListView();
      this.buttonSaveAsCsv = new Button();
      this.saveFileDialog = new SaveFileDialog();
      this.labelDescription = new Label();
      this.panelImage = new Panel();
      this.panelImage.SuspendLayout();
      this.SuspendLayout();
      this.buttonOpen.BackColor = SystemColors.Window;
      this.buttonOpen.DialogResult = DialogResult.OK;
      this.buttonOpen.Enabled = false;
      this.buttonOpen.Location = new Point(34, 224);
      this.buttonOpen.Name = "buttonOpen";
      this.buttonOpen.Size = new Size(120, 23);
      this.buttonOpen.TabIndex = 0;
      this.buttonOpen.Text = "Ö&ffnen";
      this.buttonOpen.UseVisualStyleBackColor = false;
      this.buttonOpen.Click += new EventHandler(this.buttonOpen_Click);
      this.buttonCancel.BackColor = SystemColors.Window;
      this.buttonCancel.DialogResult = DialogResult.None;
      this.buttonCancel.Location = new Point(284, 224);
      this.buttonCancel.Name = "buttonCancel";
      this.buttonCancel.Size = new Size(120, 23);
      this.buttonCancel.TabIndex = 1;
      this.buttonCancel.Text = "Abbrechen";
      this.buttonCancel.UseVisualStyleBackColor = false;
      this.buttonCancel.Click += new EventHandler(this.buttonCancel_Click);
      this.listViewFiles.BackColor = SystemColors.Window;
      this.listViewFiles.BackgroundImage = Properties.Resources.Blaue_Berge;
      this.listViewFiles.BorderStyle = BorderStyle.None;
      this.listViewFiles.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Bold, GraphicsUnit.Point, (byte) 0);
      this.listViewFiles.FullRowSelect = true;
      this.listViewFiles.Location = new Point(34, 30);
      this.listViewFiles.MultiSelect = false;
      this.listViewFiles.Name = "listViewFiles";
      this.listViewFiles.Size = new Size(370, 172);
      this.listViewFiles.Sorting = SortOrder.Ascending;
      this.listViewFiles.TabIndex = 2;
      this.listViewFiles.UseCompatibleStateImageBehavior = false;
      this.listViewFiles.View = View.List;
      this.listViewFiles.SelectedIndexChanged += new EventHandler(this.listViewFiles_SelectedIndexChanged);
      this.buttonSaveAsCsv.BackColor = SystemColors.Window;
      this.buttonSaveAsCsv.DialogResult = DialogResult.None;
      this.buttonSaveAsCsv.Enabled = false;
      this.buttonSaveAsCsv.Location = new Point(160, 224);
      this.buttonSaveAsCsv.Name = "buttonSaveAsCsv";
      this.buttonSaveAsCsv.Size = new Size(118, 23);
      this.buttonSaveAsCsv.TabIndex = 3;
      this.buttonSaveAsCsv.Text = "Als .csv speichern...";
      this.buttonSaveAsCsv.UseVisualStyleBackColor = false;
      this.buttonSaveAsCsv.Click += new EventHandler(this.buttonSaveAs_Click);
      this.labelDescription.AutoSize = true;
      this.labelDescription.BackColor = Color.Transparent;
      this.labelDescription.Font = new Font("Microsoft Sans Serif", 9.75f);
      this.labelDescription.Location = new Point(31, 205);
      this.labelDescription.Name = "labelDescription";
      this.labelDescription.Size = new Size(106, 16);
      this.labelDescription.TabIndex = 4;
      this.labelDescription.Text = "labelDescription";
      this.panelImage.BackColor = Color.Transparent;
      this.panelImage.BackgroundImage = Properties.Resources.right_both;
      this.panelImage.BackgroundImageLayout = ImageLayout.Stretch;
      this.panelImage.Controls.Add(this.labelDescription);
      this.panelImage.Controls.Add(this.listViewFiles);
      this.panelImage.Controls.Add(this.buttonOpen);
      this.panelImage.Controls.Add(this.buttonSaveAsCsv);
      this.panelImage.Controls.Add(this.buttonCancel);
      this.panelImage.Location = new Point(3, 3);
      this.panelImage.Name = "panelImage";
      this.panelImage.Size = new Size(434, 274);
      this.panelImage.TabIndex = 5;
      this.panelImage.MouseDown += new MouseEventHandler(this.panelImage_MouseDown);
      this.panelImage.MouseMove += new MouseEventHandler(this.panelImage_MouseMove);
      this.panelImage.MouseUp += new MouseEventHandler(this.panelImage_MouseUp);
      this.AutoScaleDimensions = new SizeF(6f, 13f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.BackColor = Color.Maroon;
      this.BackgroundImageLayout = ImageLayout.None;
      this.ClientSize = new Size(440, 283);
      this.Controls.Add(this.panelImage);
      this.DoubleBuffered = true;
      this.FormBorderStyle = FormBorderStyle.None;
      this.Icon = (Icon) componentResourceManager.GetObject("$this.Icon");
      this.Name = "SelectFileForm";
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = "Datei auswählen...";
      this.TopMost = true;
      this.TransparencyKey = Color.Maroon;
      this.Load += new EventHandler(this.SelectFileForm_Load);
      this.panelImage.ResumeLayout(false);
      this.panelImage.PerformLayout();
      this.ResumeLayout(false);
    }

    private Button buttonOpen;
    private Button buttonCancel;
    private ListView listViewFiles;
    private string _gkz;
    private List<LicenseKey> _listLicenseKeys;
    private string _fileDescription;
    private string _inputFileName;
    private string _saveFileName;
    private Button buttonSaveAsCsv;
    private SaveFileDialog saveFileDialog;
    private Point _mouseOffset;
    private bool _isMouseDown;
    private List<SmartFilesCommon.File> _fileList;
    private Label labelDescription;
    private SmartFilesCommon.File _selectedFile;
    private Panel panelImage;


  }
}

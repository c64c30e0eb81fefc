using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using SmartFilesCommon;
using Solrivex.IO;
using Solrivex.Common;
using System.ComponentModel;

namespace SmartFiles
{
  /// <summary>
  /// Form, in dem eine Datei zur weiteren Verarbeitung ausgewählt werden kann.
  /// </summary>
  public partial class SelectFileForm : Form
  {
    #region Constructor

    /// <summary>
    /// Initialisiert eine neue Instanz der <see cref="SelectFileForm"/> Klasse.
    /// </summary>
    public SelectFileForm()
    {
      this.InitializeComponent();

      // This constructor sets no licence keys, input name or GKZ; ListLicenseKeys must be assigned
      // before FileList gets entries, and InputFileName before saving as CSV.
      _fileList = new List<SmartFilesCommon.File>();
    }

    /// <summary>
    /// Initialisiert eine neue Instanz der <see cref="SelectFileForm"/> Klasse.
    /// </summary>
    /// <param name="fileList">The file list.</param>
    /// <param name="description">The description.</param>
    /// <param name="opacity">The opacity.</param>
    public SelectFileForm(List<SmartFilesCommon.File> fileList, string inputFileName, string description, double opacity, List<LicenseKey> listKeys, string gkz)
    {
      this.InitializeComponent();
      if (Screen.PrimaryScreen.BitsPerPixel > 24) this.Opacity = opacity;

      _inputFileName = inputFileName;

      // Both lists are copied, so later changes to the caller's lists do not reach this form; a
      // null argument makes AddRange throw.
      _fileList = new List<SmartFilesCommon.File>();
      _fileList.AddRange(fileList);

      this.labelDescription.Text = description;
      _fileDescription = description;

      _listLicenseKeys = new List<LicenseKey>();
      _listLicenseKeys.AddRange(listKeys);

      _gkz = gkz;

      // Must run last, because FillListBox reads the licence keys and the GKZ set above.
      this.FillListBox();
    }

    #endregion // Constructor

    #region Eigenschaften

    /// <summary>
    /// Gets or sets the GKZ.
    /// </summary>
    /// <value>
    /// The GKZ.
    /// </value>
    public string Gkz
    {
      get { return _gkz; }
      set { _gkz = value; }
    }

    /// <summary>
    /// Gets or sets the license keys.
    /// </summary>
    /// <value>
    /// The license keys.
    /// </value>
    public List<LicenseKey> ListLicenseKeys
    {
      get { return _listLicenseKeys; }
      set { _listLicenseKeys = value; }
    }

    /// <summary>
    /// Gets or sets the file description.
    /// </summary>
    /// <value>
    /// The file description.
    /// </value>
    public string FileDescription
    {
      get { return _fileDescription; }
      set { _fileDescription = value; }
    }

    /// <summary>
    /// Gets or sets the process file name.
    /// </summary>
    /// <value>
    /// The name of the process file.
    /// </value>
    public string InputFileName
    {
      get { return _inputFileName; }
      set { _inputFileName = value; }
    }

    /// <summary>
    /// Gets or sets the save file name.
    /// </summary>
    /// <value>
    /// The name of the save file.
    /// </value>
    public string SaveFileName
    {
      get { return _saveFileName; }
      set { _saveFileName = value; }
    }

    /// <summary>
    /// Gets or sets the mouse offset.
    /// </summary>
    /// <value>
    /// The mouse offset.
    /// </value>
    public Point MouseOffset
    {
      get { return _mouseOffset; }
      set { _mouseOffset = value; }
    }

    /// <summary>
    /// Gets or sets a value indicating whether this instance is mouse down.
    /// </summary>
    /// <value>
    ///   <c>true</c> if this instance is mouse down; otherwise, <c>false</c>.
    /// </value>
    public bool IsMouseDown
    {
      get { return _isMouseDown; }
      set { _isMouseDown = value; }
    }

    /// <summary>
    /// Sets the file list.
    /// </summary>
    /// <value>
    /// The file list.
    /// </value>
    public List<SmartFilesCommon.File> FileList
    {
      // Assigning rebuilds the list at once with the current licence keys and GKZ.
      set { _fileList = value; this.FillListBox(); }
    }

    /// <summary>
    /// Gets the selected file.
    /// </summary>
    /// <value>
    /// The selected file.
    /// </value>
    public SmartFilesCommon.File SelectedFile
    {
      get { return _selectedFile; }
    }


    #endregion

    #region Events

    /// <summary>
    /// Handles the SelectedIndexChanged event of the listViewFiles control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void listViewFiles_SelectedIndexChanged(object sender, EventArgs e)
    {
      // Every selection change, including losing the selection, starts from the unlicensed state:
      // Open off, Save as CSV on, form description shown.
      this.buttonOpen.Enabled = false;
      this.buttonSaveAsCsv.Enabled = true;
      this.labelDescription.Text = _fileDescription;

      if (this.listViewFiles.SelectedItems.Count > 0)
      {
        // Licensed items carry their File in Tag, unlicensed ones the marker string set in
        // FillListBox.
        if (string.Compare(this.listViewFiles.SelectedItems[0].Tag.ToString(), "NOLICENSE") != 0)
        {
          _selectedFile = (SmartFilesCommon.File)this.listViewFiles.SelectedItems[0].Tag;
          this.labelDescription.Text = _selectedFile.Description;

          this.buttonOpen.Enabled = true;
          // Save as CSV is offered only while no licensed template is selected.
          this.buttonSaveAsCsv.Enabled = false;
        }
        else
        {
          this.labelDescription.Text = "Für diese Verarbeitung benötigen sie einen Lizenzschlüssel!";
        }
      }


    }

    /// <summary>
    /// Fills the list box.
    /// </summary>    
    private void FillListBox()
    {
      this.listViewFiles.Items.Clear();

      this.listViewFiles.SmallImageList = new System.Windows.Forms.ImageList();

      string iconTempPath = System.IO.Path.Combine(Application.StartupPath, "temp");
      // The temp folder is created even for an empty list but deleted only when the list has
      // entries.
      Solrivex.IO.Directory.CreateDirectoryIfNotExists(iconTempPath);

      if (_fileList.Count > 0)
      {
        foreach (SmartFilesCommon.File file in _fileList)
        {
          //Add Icon to image list
          string iconFile = System.IO.Path.Combine(iconTempPath, file.FileName);

          // One icon per extension: a one-space placeholder named like the template is written so
          // the shell can return the icon for its extension, since ExtractAssociatedIcon needs an
          // existing file.
          if (!listViewFiles.SmallImageList.Images.ContainsKey(System.IO.Path.GetExtension(iconFile)))
          {
            System.IO.File.WriteAllText(iconFile, " ");
            System.Drawing.Icon icon = System.Drawing.Icon.ExtractAssociatedIcon(iconFile);
            this.listViewFiles.SmallImageList.Images.Add(System.IO.Path.GetExtension(iconFile), icon);
          }

          // Shown without extension; the image key is the extension, so all templates of one type
          // share the first icon.
          ListViewItem item = new ListViewItem(System.IO.Path.GetFileNameWithoutExtension(file.FileName), System.IO.Path.GetExtension(iconFile));

          // Every item starts unlicensed: grey and tagged with the marker.
          item.Tag = "NOLICENSE";
          item.ForeColor = System.Drawing.Color.DarkGray;

          // With no keys at all, only templates without a licence key are usable.
          if (_listLicenseKeys.Count == 0 && !CheckValue.CheckIfValueFilled(file.LicenseKey))
          {
            item.ForeColor = System.Drawing.Color.Black;
            item.Tag = file;
          }
          else
          {
            // One matching key is enough. A template without a licence key is unlocked by the
            // first key; one with a key needs a key equal to it ignoring case, or exactly equal to
            // CreateKey of the GKZ and that key.
            foreach (LicenseKey licenseKey in _listLicenseKeys)
            {
              bool isKeyAvailable = false;
              if (CheckValue.CheckIfValueFilled(file.LicenseKey))
              {
                string newKey = SmartFilesCommon.Base.CreateKey(_gkz, file.LicenseKey);
                if (string.Compare(licenseKey.Key, file.LicenseKey, true) == 0 || licenseKey.Key == newKey) isKeyAvailable = true;
              }
              else isKeyAvailable = true;
              if (isKeyAvailable)
              {
                item.ForeColor = System.Drawing.Color.Black;
                item.Tag = file;
                break;
              }
            }
          }
          this.listViewFiles.Items.Add(item);
        }

        Solrivex.IO.Directory.Delete(iconTempPath);
      }
    }

    /// <summary>
    /// Handles the Click event of the buttonCancel control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void buttonCancel_Click(object sender, EventArgs e)
    {
      this.listViewFiles.SelectedItems.Clear();

      DialogResult result = MessageBox.Show("Sind Sie sicher, dass sie den Vorgang abbrechen möchten?",
                                            "Abbrechen",
                                            MessageBoxButtons.YesNo,
                                            MessageBoxIcon.Question);

      // Yes ends the whole application, not only this dialog: Application.Exit would only close
      // the windows, and the caller would show this dialog again.
      if (result == DialogResult.Yes) Environment.Exit(0);

    }

    /// <summary>
    /// Handles the Load event of the SelectFileForm control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void SelectFileForm_Load(object sender, EventArgs e)
    {
      // Open needs a licensed selection; Save as CSV is on until one is made, overriding the
      // designer's disabled state.
      this.buttonOpen.Enabled = false;
      this.buttonSaveAsCsv.Enabled = true;
    }

    /// <summary>
    /// Handles the MouseDown event of the panelImage control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.Windows.Forms.MouseEventArgs"/> instance containing the event data.</param>
    private void panelImage_MouseDown(object sender, MouseEventArgs e)
    {
      Cursor.Current = Cursors.SizeAll;

      if (e.Button == MouseButtons.Left)
      {
        int xOffset = -e.X - panelImage.Left;
        int yOffset = -e.Y - panelImage.Top;
        _mouseOffset = new Point(xOffset, yOffset);
        _isMouseDown = true;
      }
    }

    /// <summary>
    /// Handles the MouseMove event of the panelImage control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.Windows.Forms.MouseEventArgs"/> instance containing the event data.</param>
    private void panelImage_MouseMove(object sender, MouseEventArgs e)
    {
      if (_isMouseDown)
      {
        Point mousePosition = Control.MousePosition;
        mousePosition.Offset(_mouseOffset.X, _mouseOffset.Y);
        Location = mousePosition;
      }
    }

    /// <summary>
    /// Handles the MouseUp event of the panelImage control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.Windows.Forms.MouseEventArgs"/> instance containing the event data.</param>
    private void panelImage_MouseUp(object sender, MouseEventArgs e)
    {
      Cursor.Current = Cursors.AppStarting;
      if (e.Button == MouseButtons.Left)
      {
        _isMouseDown = false;
      }
    }

    /// <summary>
    /// Handles the Click event of the buttonSaveAs control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void buttonSaveAs_Click(object sender, EventArgs e)
    {
      // Clearing the selection resets the buttons through SelectedIndexChanged.
      this.listViewFiles.SelectedItems.Clear();
      this.saveFileDialog.Filter = "CSV Dateien (.csv)|*.csv";

      // Default name: "data.smart" becomes "data.csv"; asterisks are removed and "lmr" becomes
      // ".csv".
      this.saveFileDialog.FileName = _inputFileName.Replace(".smart", ".csv").Replace("*", "").Replace("lmr", ".csv");
      DialogResult saveDlgResult = saveFileDialog.ShowDialog();
      if (saveDlgResult == DialogResult.OK)
      {
        _saveFileName = saveFileDialog.FileName;

        // Retry tells the caller to save as CSV to SaveFileName.
        this.DialogResult = DialogResult.Retry;
        this.Close();
      }
    }

    /// <summary>
    /// Handles the Click event of the buttonOpen control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    private void buttonOpen_Click(object sender, EventArgs e)
    {
      // Ignore tells the caller to open SelectedFile; it replaces the OK the button sets before
      // Click.
      this.DialogResult = DialogResult.Ignore;
    }

    #endregion

  }
}

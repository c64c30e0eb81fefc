/*
 * Shows a borderless, always-on-top dialog where the user chooses whether to add new appointments
 * and whether to delete groups marked in the list, then closes it with the button. The two
 * check-box handlers copy their states into the fields behind AddNew and DeleteSelected, and
 * ticking delete also unlocks the public list. Dragging the panel image moves the window:
 * MouseDown records the cursor offset and sets the drag flag, MouseMove moves the form while the
 * flag is set, and a left-button MouseUp clears it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SmartFiles
{
  /// <summary>
  /// Borderless dialog whose Maroon background is the transparency key, so only the panel image
  /// shows; dragging the panel moves the window.
  /// </summary>
  public class OutlookCalendarForm : Form
  {
    /// <summary>
    /// Written by the delete check-box handler; setting DeleteSelected does not tick the box.
    /// </summary>
    private bool _deleteSelected;
    private bool _addNew;
    private Point _mouseOffset;
    /// <summary>
    /// Set only by a left-button MouseDown and cleared only by a left-button MouseUp; MouseMove
    /// moves the form only while it is true.
    /// </summary>
    private bool _isMouseDown;
    private IContainer components;
    private Button buttonAusführen;
    public ListView listViewOutlookItems;
    private CheckBox checkBoxDelete;
    public CheckBox checkBoxHinzufügen;
    private Panel panelImage;

    public OutlookCalendarForm(double opacity)
    {
      this.InitializeComponent();
      // Opacity is applied only above 24 bits per pixel; otherwise the form stays fully opaque.
      if (Screen.PrimaryScreen.BitsPerPixel > 24)
      {
        this.Opacity = opacity;
      }

      this.checkBoxDelete.Checked = false;
      // Only this line changes a Checked value, so only its handler runs here and sets AddNew to
      // true; DeleteSelected keeps its false default.
      this.checkBoxHinzufügen.Checked = true;
    }

    public bool DeleteSelected
    {
      get
      {
        return this._deleteSelected;
      }
      set
      {
        this._deleteSelected = value;
      }
    }

    public bool AddNew
    {
      get
      {
        return this._addNew;
      }
      set
      {
        this._addNew = value;
      }
    }

    public Point MouseOffset
    {
      get
      {
        return this._mouseOffset;
      }
      set
      {
        this._mouseOffset = value;
      }
    }

    public bool IsMouseDown
    {
      get
      {
        return this._isMouseDown;
      }
      set
      {
        this._isMouseDown = value;
      }
    }

    private void panelImage_MouseDown(object sender, MouseEventArgs e)
    {
      Cursor.Current = Cursors.SizeAll;
      if (e.Button == MouseButtons.Left)
      {
        // Example: a click at (20,10) gives offset (-20,-10); the borderless form has no frame.
        // MouseMove then puts the form at cursor (500,300) plus offset, (480,290).
        int x = -e.X;
        int y = -e.Y;
        this._mouseOffset = new Point(x, y);
        this._isMouseDown = true;
      }
    }

    private void panelImage_MouseMove(object sender, MouseEventArgs e)
    {
      if (this._isMouseDown)
      {
        Point mousePosition = MousePosition;
        mousePosition.Offset(this._mouseOffset.X, this._mouseOffset.Y);
        Location = mousePosition;
      }
    }

    private void panelImage_MouseUp(object sender, MouseEventArgs e)
    {
      // The cursor changes for any button, but only a left release ends the drag, so releasing
      // another button leaves the form following the mouse.
      Cursor.Current = Cursors.AppStarting;
      if (e.Button == MouseButtons.Left)
      {
        this._isMouseDown = false;
      }
    }

    private void buttonAusführen_Click(object sender, EventArgs e)
    {
      // No DialogResult is set here; the choices are carried by AddNew, DeleteSelected and the
      // check marks in the public list.
      this.Close();
    }

    private void checkBoxHinzufügen_CheckedChanged(object sender, EventArgs e)
    {
      this._addNew = this.checkBoxHinzufügen.Checked;
    }

    private void checkBoxDelete_CheckedChanged(object sender, EventArgs e)
    {
      // Ticking delete enables the list and shows its check boxes so groups can be marked;
      // unticking hides them again.
      this.listViewOutlookItems.Enabled = this.checkBoxDelete.Checked;
      this.listViewOutlookItems.CheckBoxes = this.checkBoxDelete.Checked;
      this._deleteSelected = this.checkBoxDelete.Checked;
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
      {
        this.components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// The list starts disabled and holds one placeholder item and two groups that ShowGroups
    /// hides. The panel sits at the origin, so MouseDown's click offset is also the form's offset.
    /// </summary>
    private void InitializeComponent()
    {
      ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof(OutlookCalendarForm));
      ListViewGroup listViewGroup1 = new ListViewGroup("ListViewGroup", HorizontalAlignment.Left);
      ListViewGroup listViewGroup2 = new ListViewGroup("ListViewGroup", HorizontalAlignment.Left);
      ListViewItem listViewItem1 = new ListViewItem("asdf");
      this.buttonAusführen = new Button();
      this.listViewOutlookItems = new ListView();
      this.checkBoxHinzufügen = new CheckBox();
      this.checkBoxDelete = new CheckBox();
      this.panelImage = new Panel();
      this.panelImage.SuspendLayout();
      this.SuspendLayout();
      this.buttonAusführen.Location = new Point(164, 233);
      this.buttonAusführen.Name = "buttonAusführen";
      this.buttonAusführen.Size = new Size(97, 22);
      this.buttonAusführen.TabIndex = 1;
      this.buttonAusführen.Text = "Durchführen";
      this.buttonAusführen.UseVisualStyleBackColor = true;
      this.buttonAusführen.Click += new EventHandler(this.buttonAusführen_Click);
      this.listViewOutlookItems.BackColor = SystemColors.Menu;
      this.listViewOutlookItems.BackgroundImage = (Image) componentResourceManager.GetObject("listViewOutlookItems.BackgroundImage");
      this.listViewOutlookItems.Enabled = false;
      this.listViewOutlookItems.FullRowSelect = true;
      listViewGroup1.Header = "ListViewGroup";
      listViewGroup1.Name = "listViewGroup1";
      listViewGroup2.Header = "ListViewGroup";
      listViewGroup2.Name = "listViewGroup2";
      this.listViewOutlookItems.Groups.AddRange(new ListViewGroup[2]
      {
        listViewGroup1,
        listViewGroup2
      });
      listViewItem1.StateImageIndex = 0;
      this.listViewOutlookItems.Items.AddRange(new ListViewItem[1]
      {
        listViewItem1
      });
      this.listViewOutlookItems.LabelWrap = false;
      this.listViewOutlookItems.Location = new Point(30, 83);
      this.listViewOutlookItems.Name = "listViewOutlookItems";
      this.listViewOutlookItems.ShowGroups = false;
      this.listViewOutlookItems.Size = new Size(371, 144);
      this.listViewOutlookItems.TabIndex = 4;
      this.listViewOutlookItems.UseCompatibleStateImageBehavior = false;
      this.listViewOutlookItems.View = View.List;
      this.checkBoxHinzufügen.AutoSize = true;
      this.checkBoxHinzufügen.BackColor = Color.Transparent;
      this.checkBoxHinzufügen.Location = new Point(30, 37);
      this.checkBoxHinzufügen.Name = "checkBoxHinzufügen";
      this.checkBoxHinzufügen.Size = new Size(197, 17);
      this.checkBoxHinzufügen.TabIndex = 5;
      this.checkBoxHinzufügen.Text = "Neue Termine (%#CAT#%) einfügen";
      this.checkBoxHinzufügen.UseVisualStyleBackColor = false;
      this.checkBoxHinzufügen.CheckedChanged += new EventHandler(this.checkBoxHinzufügen_CheckedChanged);
      this.checkBoxDelete.AutoSize = true;
      this.checkBoxDelete.BackColor = Color.Transparent;
      this.checkBoxDelete.Location = new Point(30, 60);
      this.checkBoxDelete.Name = "checkBoxDelete";
      this.checkBoxDelete.Size = new Size(201, 17);
      this.checkBoxDelete.TabIndex = 6;
      this.checkBoxDelete.Text = "Ausgewählte Termingruppen löschen";
      this.checkBoxDelete.UseVisualStyleBackColor = false;
      this.checkBoxDelete.CheckedChanged += new EventHandler(this.checkBoxDelete_CheckedChanged);
      this.panelImage.BackColor = Color.Transparent;
      this.panelImage.BackgroundImage = Properties.Resources.right_both;
      this.panelImage.Controls.Add(this.checkBoxHinzufügen);
      this.panelImage.Controls.Add(this.checkBoxDelete);
      this.panelImage.Controls.Add(this.buttonAusführen);
      this.panelImage.Controls.Add(this.listViewOutlookItems);
      this.panelImage.Location = new Point(0, 0);
      this.panelImage.Name = "panelImage";
      this.panelImage.Size = new Size(430, 272);
      this.panelImage.TabIndex = 7;
      this.panelImage.MouseDown += new MouseEventHandler(this.panelImage_MouseDown);
      this.panelImage.MouseMove += new MouseEventHandler(this.panelImage_MouseMove);
      this.panelImage.MouseUp += new MouseEventHandler(this.panelImage_MouseUp);
      this.AutoScaleDimensions = new SizeF(6f, 13f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.AutoValidate = AutoValidate.EnablePreventFocusChange;
      this.BackColor = Color.Maroon;
      this.BackgroundImageLayout = ImageLayout.Stretch;
      this.ClientSize = new Size(433, 276);
      this.Controls.Add(this.panelImage);
      this.DoubleBuffered = true;
      this.FormBorderStyle = FormBorderStyle.None;
      this.Icon = (Icon) componentResourceManager.GetObject("$this.Icon");
      this.Name = "OutlookCalendarForm";
      this.SizeGripStyle = SizeGripStyle.Hide;
      this.StartPosition = FormStartPosition.CenterScreen;
      this.TopMost = true;
      this.TransparencyKey = Color.Maroon;
      this.panelImage.ResumeLayout(false);
      this.panelImage.PerformLayout();
      this.ResumeLayout(false);
    }
  }
}

/*
 * Borderless, always-on-top window where the user picks a window opacity from 30 to 100 percent,
 * which the caller reads back through the form's own Opacity property. Moving the track bar
 * changes Opacity live, and Apply closes a modal dialog with DialogResult.OK. Dragging the
 * background panel moves the window because the three mouse handlers share _mouseOffset and
 * _isMouseDown.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SmartFiles
{
  public class OpacityForm : Form
  {
    private IContainer components = null;
    private TrackBar trackBarOpacity;
    private Button buttonApply;
    private Panel panelImage;
    private Label labelHint;
    /// <summary>
    /// Negated click point inside the panel; while dragging it is added to the screen cursor
    /// position so the grabbed point stays under the cursor.
    /// </summary>
    private Point _mouseOffset;
    private bool _isMouseDown;

    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
      {
        this.components.Dispose();
      }
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof (OpacityForm));
      this.trackBarOpacity = new TrackBar();
      this.buttonApply = new Button();
      this.panelImage = new Panel();
      this.labelHint = new Label();
      this.trackBarOpacity.BeginInit();
      this.panelImage.SuspendLayout();
      this.SuspendLayout();
      this.trackBarOpacity.BackColor = Color.PowderBlue;
      this.trackBarOpacity.Location = new Point(32, 59);
      this.trackBarOpacity.Maximum = 100;
      this.trackBarOpacity.Minimum = 30;
      this.trackBarOpacity.Name = "trackBarOpacity";
      this.trackBarOpacity.Size = new Size(297, 45);
      this.trackBarOpacity.TabIndex = 0;
      this.trackBarOpacity.TickFrequency = 5;
      this.trackBarOpacity.TickStyle = TickStyle.TopLeft;
      this.trackBarOpacity.Value = 100;
      this.trackBarOpacity.ValueChanged += new EventHandler(this.trackBarOpacity_ValueChanged);
      this.buttonApply.Location = new Point(124, 110);
      this.buttonApply.Name = "buttonApply";
      this.buttonApply.Size = new Size(126, 23);
      this.buttonApply.TabIndex = 1;
      this.buttonApply.Text = "Anwenden";
      this.buttonApply.UseVisualStyleBackColor = true;
      this.buttonApply.Click += new EventHandler(this.buttonApply_Click);
      this.panelImage.BackColor = Color.Transparent;
      this.panelImage.BackgroundImage = Properties.Resources.TransparencyFormBackground;
      this.panelImage.BackgroundImageLayout = ImageLayout.None;
      this.panelImage.Controls.Add(this.trackBarOpacity);
      this.panelImage.Controls.Add(this.labelHint);
      this.panelImage.Controls.Add(this.buttonApply);
      this.panelImage.Dock = DockStyle.Fill;
      this.panelImage.Location = new Point(0, 0);
      this.panelImage.Name = "panelImage";
      this.panelImage.Size = new Size(367, 167);
      this.panelImage.TabIndex = 2;
      this.panelImage.MouseDown += new MouseEventHandler(this.panelImage_MouseDown);
      this.panelImage.MouseMove += new MouseEventHandler(this.panelImage_MouseMove);
      this.panelImage.MouseUp += new MouseEventHandler(this.panelImage_MouseUp);
      this.labelHint.AutoSize = true;
      this.labelHint.Location = new Point(29, 32);
      this.labelHint.Name = "labelHint";
      this.labelHint.Size = new Size(309, 13);
      this.labelHint.TabIndex = 2;
      this.labelHint.Text = "Bewegen sie den Schieberegler um die Transparenz zu ändern! ";
      this.AutoScaleDimensions = new SizeF(6f, 13f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.BackColor = Color.Maroon;
      this.BackgroundImageLayout = ImageLayout.Stretch;
      this.ClientSize = new Size(367, 167);
      this.Controls.Add(this.panelImage);
      this.DoubleBuffered = true;
      this.FormBorderStyle = FormBorderStyle.None;
      this.Icon = (Icon) componentResourceManager.GetObject("$this.Icon");
      this.Name = "OpacityForm";
      this.StartPosition = FormStartPosition.CenterScreen;
      this.Text = "OpacityForm";
      this.TopMost = true;
      this.TransparencyKey = Color.Maroon;
      this.trackBarOpacity.EndInit();
      this.panelImage.ResumeLayout(false);
      this.panelImage.PerformLayout();
      this.ResumeLayout(false);
    }

    /// <summary>
    /// opacity must lie between 0.3 and 1.0, because the track bar spans 30 to 100 and
    /// TrackBar.Value throws outside that range; for example, 0.75 gives value 75.
    /// InitializeComponent must run first because it creates the track bar.
    /// </summary>
    public OpacityForm(double opacity)
    {
      this.InitializeComponent();
      this.Opacity = opacity;
      this.trackBarOpacity.Value = Convert.ToInt32(opacity * 100.0);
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
        // Example: grabbed at (40, 20), cursor at screen (500, 300), gives Location (460, 280).
        // Panel and form coordinates match because the panel is docked at the form's corner and
        // the form has no border.
        Point mousePosition = MousePosition;
        mousePosition.Offset(this._mouseOffset.X, this._mouseOffset.Y);
        this.Location = mousePosition;
      }
    }

    private void panelImage_MouseUp(object sender, MouseEventArgs e)
    {
      Cursor.Current = Cursors.AppStarting;
      if (e.Button == MouseButtons.Left)
      {
        this._isMouseDown = false;
      }
    }

    private void trackBarOpacity_ValueChanged(object sender, EventArgs e)
    {
      // Value 65 gives Opacity 0.65.
      this.Opacity = this.trackBarOpacity.Value / 100.0;
    }

    private void buttonApply_Click(object sender, EventArgs e)
    {
      this.DialogResult = DialogResult.OK;
    }
  }
}

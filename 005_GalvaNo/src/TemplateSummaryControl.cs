using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace GalvaNo
{
    /// <summary>
    /// One template in a list: its preview and title, and a pin button. A click selects it;
    /// a double click chooses it: a template on disk is handed to the host at once, one on the
    /// cloud drive is downloaded first.
    /// </summary>
    public class TemplateSummaryControl : UserControl
    {
        private readonly Template _template;
        private readonly PictureBox _pictureBox = new PictureBox();
        private readonly Label _labelTitle = new Label();
        private readonly Button _buttonPin = new Button();

        public event EventHandler<Globals.TemplateEventArgs> templateDownloadedHandler;
        public event EventHandler<Globals.TemplateEventArgs> templateUseLocalHandler;
        public event EventHandler<Globals.TemplateEventArgs> templatePinnedHandler;
        public event EventHandler<Globals.TemplateEventArgs> templateFlashHandler;
        public event EventHandler controlClicked;

        public TemplateSummaryControl(Template template)
        {
            _template = template;

            Size = new Size(150, 200);
            Margin = new Padding(6);
            BackColor = Globals.CurrentlySelectedTemplateTitle == template.Name ? Globals.TemplateSelectedColor : Color.Transparent;

            _pictureBox.Image = template.Image;
            _pictureBox.SizeMode = PictureBoxSizeMode.Zoom;
            _pictureBox.SetBounds(5, 5, 140, 140);

            _labelTitle.Text = template.Title;
            _labelTitle.TextAlign = ContentAlignment.TopCenter;
            _labelTitle.SetBounds(5, 148, 140, 48);

            _buttonPin.Text = template.IsPinned ? "\u25BC" : "\u25B3";
            _buttonPin.FlatStyle = FlatStyle.Flat;
            _buttonPin.FlatAppearance.BorderSize = 0;
            _buttonPin.SetBounds(122, 5, 24, 24);
            // The blank project stands first in every list and is not pinned.
            _buttonPin.Visible = template.Type != Globals.TEMPLATE_TYPE.BLANK;
            _buttonPin.Click += buttonPin_Click;

            Controls.Add(_buttonPin);
            Controls.Add(_pictureBox);
            Controls.Add(_labelTitle);
            foreach (Control control in new Control[] { this, _pictureBox, _labelTitle })
            {
                control.Click += control_Click;
                control.DoubleClick += control_DoubleClick;
                control.MouseEnter += control_MouseEnter;
                control.MouseLeave += control_MouseLeave;
            }
        }

        public Template Template
        {
            get { return _template; }
        }

        /// <summary>
        /// A cloud template has no file on disk until it is downloaded.
        /// </summary>
        private bool NeedsDownload
        {
            get { return _template.Type != Globals.TEMPLATE_TYPE.BLANK && String.IsNullOrEmpty(_template.LocalPath); }
        }

        private void control_Click(object sender, EventArgs e)
        {
            Globals.CurrentlySelectedTemplateTitle = _template.Name;
            if (controlClicked != null)
                controlClicked(this, e);
        }

        private void control_DoubleClick(object sender, EventArgs e)
        {
            if (!NeedsDownload)
            {
                if (templateUseLocalHandler != null)
                    templateUseLocalHandler(this, new Globals.TemplateEventArgs(_template));
                return;
            }

            // A template that can't be fetched is handed on as null.
            Template downloaded = null;
            Cursor = Cursors.WaitCursor;
            try
            {
                Globals.DownloadTemplates(_template);
                if (File.Exists(_template.LocalPath))
                    downloaded = _template;
            }
            catch (Exception)
            {
                _template.LocalPath = "";
            }
            Cursor = Cursors.Default;
            if (templateDownloadedHandler != null)
                templateDownloadedHandler(this, new Globals.TemplateEventArgs(downloaded));
        }

        /// <summary>
        /// Pinning is kept in the registry. The list is then reordered, and the template flashes
        /// at its new place.
        /// </summary>
        private void buttonPin_Click(object sender, EventArgs e)
        {
            _template.IsPinned = !_template.IsPinned;
            Globals.UpdatePinnedTemplateInRegistry(_template);
            if (templatePinnedHandler != null)
                templatePinnedHandler(this, new Globals.TemplateEventArgs(_template));
            if (templateFlashHandler != null)
                templateFlashHandler(this, new Globals.TemplateEventArgs(_template));
        }

        private void control_MouseEnter(object sender, EventArgs e)
        {
            if (Globals.CurrentlySelectedTemplateTitle != _template.Name)
                BackColor = Globals.TemplateMouseEnterColor;
        }

        private void control_MouseLeave(object sender, EventArgs e)
        {
            if (Globals.CurrentlySelectedTemplateTitle != _template.Name)
                BackColor = Color.Transparent;
        }
    }
}

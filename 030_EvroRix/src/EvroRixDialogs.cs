/*
 * Wraps the WinForms message box, open dialog and save dialog so their outcome is also published
 * through events, letting listeners elsewhere carry on the flow that asked. Each wrapper keeps its
 * settings as properties, copies them into a new framework dialog on every call, and writes the
 * results back before raising its events. The message box uses MessageBoxActionEnum as a tag
 * naming which flow asked, and Show saves, checks and resets that tag around the listener calls.
 */
using System;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// The program's one message box. Callers set MessageBoxActionEnum before Show; every
    /// listener of OnMessageBoxButtonClicked then reads the action and DialogResult to carry on
    /// the flow that asked. The action returns to None after the listeners ran, unless one of
    /// them set a new one.
    /// </summary>
    public class EvroRixMessageBox
    {
        public delegate void MessageBoxButtonClickedEventHandler(object sender, EventArgs e);
        public event MessageBoxButtonClickedEventHandler OnMessageBoxButtonClicked;

        /// <summary>
        /// Set by the caller before Show so that listeners can tell which question was answered.
        /// </summary>
        public GlobalDefinitions.MessageBoxActionEnum MessageBoxActionEnum { get; set; }
        /// <summary>
        /// Only Show writes this, before raising the event.
        /// </summary>
        public DialogResult DialogResult { get; private set; }

        public void SetDefaultValues()
        {
            MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.None;
            DialogResult = DialogResult.None;
        }

        public DialogResult Show(string text)
        {
            // Uses the application title as the caption, or an empty caption when ApplicationInfo
            // is null.
            return Show(text, ApplicationSpace.ApplicationInfo != null ? ApplicationSpace.ApplicationInfo.Title : "", MessageBoxButtons.OK, MessageBoxIcon.None);
        }

        public DialogResult Show(string text, string caption)
        {
            return Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.None);
        }

        public DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            // The action is remembered before showing the box, so a different value after the
            // listeners have run means one of them started a new flow.
            GlobalDefinitions.MessageBoxActionEnum action = MessageBoxActionEnum;
            DialogResult = MessageBox.Show(text, caption, buttons, icon);
            // A local copy, because a listener may show another message and overwrite
            // DialogResult; the return value is still this call's answer.
            DialogResult result = DialogResult;
            OnMessageBoxButtonClicked?.Invoke(this, EventArgs.Empty);
            // When a listener sets a new action and calls Show again, the nested call resets the
            // action to None itself. The outer call then sees a change and leaves it.
            if (MessageBoxActionEnum == action)
            {
                MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.None;
            }
            return result;
        }
    }

    /// <summary>
    /// The program's open dialog: OnEvroRixOpenFileDialogOpenClicked tells the listeners, who
    /// read OpenFileDialogActionEnum and FileName, that a file was chosen.
    /// </summary>
    public class EvroRixOpenFileDialog
    {
        public delegate void EvroRixOpenFileDialogOpenClickedEvenHandler(object sender, EventArgs e);
        public event EvroRixOpenFileDialogOpenClickedEvenHandler OnEvroRixOpenFileDialogOpenClicked;

        public GlobalDefinitions.OpenFileDialogActionEnum OpenFileDialogActionEnum { get; set; }
        public string FileName { get; set; }
        public string Filter { get; set; }
        public int FilterIndex { get; set; }
        public bool RestoreDirectory { get; set; }

        public EvroRixOpenFileDialog()
        {
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            // FilterIndex is 1-based, so 1 selects the first filter.
            OpenFileDialogActionEnum = GlobalDefinitions.OpenFileDialogActionEnum.OpenProject;
            FileName = "";
            Filter = "";
            FilterIndex = 1;
            RestoreDirectory = false;
        }

        public DialogResult ShowDialog()
        {
            // A new dialog for every call, disposed when the call returns.
            using (OpenFileDialog dialog = new OpenFileDialog { FileName = FileName, Filter = Filter, FilterIndex = FilterIndex, RestoreDirectory = RestoreDirectory })
            {
                DialogResult result = dialog.ShowDialog();
                // Only OK writes FileName and raises the event; a cancel returns quietly with
                // FileName unchanged.
                if (result == DialogResult.OK)
                {
                    FileName = dialog.FileName;
                    OnEvroRixOpenFileDialogOpenClicked?.Invoke(this, EventArgs.Empty);
                }
                return result;
            }
        }
    }

    /// <summary>
    /// The program's save dialog: a chosen file raises OnEvroRixSaveFileDialogSaveClicked, a
    /// cancel raises OnEvroRixSaveFileDialogCancelClicked. Listeners read SaveFileDialogActionEnum
    /// and FileName.
    /// </summary>
    public class EvroRixSaveFileDialog
    {
        public delegate void EvroRixSaveFileDialogSaveClickedEvenHandler(object sender, EventArgs e);
        public delegate void EvroRixSaveFileDialogCancelClickedEvenHandler(object sender, EventArgs e);
        public event EvroRixSaveFileDialogSaveClickedEvenHandler OnEvroRixSaveFileDialogSaveClicked;
        public event EvroRixSaveFileDialogCancelClickedEvenHandler OnEvroRixSaveFileDialogCancelClicked;

        public GlobalDefinitions.SaveFileDialogActionEnum SaveFileDialogActionEnum { get; set; }
        public string FileName { get; set; }
        public string Filter { get; set; }
        public string InitialDirectory { get; set; }
        public bool RestoreDirectory { get; set; }
        public string Title { get; set; }

        public EvroRixSaveFileDialog()
        {
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            SaveFileDialogActionEnum = GlobalDefinitions.SaveFileDialogActionEnum.SaveProject;
            FileName = "";
            Filter = "";
            InitialDirectory = "";
            RestoreDirectory = false;
            Title = "";
        }

        public DialogResult ShowDialog()
        {
            // Settings are copied in afresh each time, so changes between calls take effect.
            using (SaveFileDialog dialog = new SaveFileDialog { FileName = FileName, Filter = Filter, InitialDirectory = InitialDirectory, RestoreDirectory = RestoreDirectory, Title = Title })
            {
                DialogResult result = dialog.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // FileName is written back before the event, so listeners read the chosen
                    // path.
                    FileName = dialog.FileName;
                    OnEvroRixSaveFileDialogSaveClicked?.Invoke(this, EventArgs.Empty);
                }
                else
                {
                    // Any result other than OK counts as a cancel and raises the cancel event.
                    OnEvroRixSaveFileDialogCancelClicked?.Invoke(this, EventArgs.Empty);
                }
                return result;
            }
        }
    }
}

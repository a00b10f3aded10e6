/*
 * A modal dialog for a level's two options. The caller sets LevelTitle, ColumnTitle and both flags
 * before showing it, then reads the flags back after OK. The flags are the check boxes' Checked
 * state, with no other copy kept. The window title is built when the form loads, from the two
 * title properties. Enter and Esc work through AcceptButton and CancelButton.
 */
using System.Windows.Forms;

using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    /// <summary>
    /// Dialog with the options of a level: whether equal topics are kept apart and whether empty
    /// cells give no topic.
    /// </summary>
    public class LevelOptionsForm : Form
    {
        private readonly CheckBox m_allowDuplicatesCheckBox;
        private readonly CheckBox m_skipEmptyCellsCheckBox;

        public LevelOptionsForm()
        {
            m_allowDuplicatesCheckBox = new CheckBox { AutoSize = true, Name = "m_allowDuplicatesCheckBox", Text = Resources.LevelOption_AllowDuplicates };
            m_skipEmptyCellsCheckBox = new CheckBox { AutoSize = true, Name = "m_skipEmptyCellsCheckBox", Text = Resources.LevelOption_SkipEmptyCells };
            var okButton = new Button { DialogResult = DialogResult.OK, Name = "m_okButton", Text = Resources.Button_OK };
            var cancelButton = new Button { DialogResult = DialogResult.Cancel, Name = "m_cancelButton", Text = Resources.Button_Cancel };
            var buttons = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.RightToLeft, Dock = DockStyle.Fill };
            // With right-to-left flow, Cancel is added first and sits at the right edge, with OK
            // to its left.
            buttons.Controls.AddRange(new Control[] { cancelButton, okButton });
            var layout = new TableLayoutPanel { AutoSize = true, ColumnCount = 1, Dock = DockStyle.Fill, Padding = new Padding(8) };
            layout.Controls.Add(m_allowDuplicatesCheckBox);
            layout.Controls.Add(m_skipEmptyCellsCheckBox);
            layout.Controls.Add(buttons);
            Controls.Add(layout);
            AcceptButton = okButton;
            CancelButton = cancelButton;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowIcon = false;
            ShowInTaskbar = false;
            // The title is built on Load, not in the constructor, because the caller assigns
            // LevelTitle and ColumnTitle after construction.
            Load += (s, e) => Text = GetTitle(LevelTitle, ColumnTitle);
        }

        /// <summary>
        /// Both default to empty, so an unset title never reaches GetTitle as null.
        /// </summary>
        internal string LevelTitle { get; set; } = string.Empty;
        internal string ColumnTitle { get; set; } = string.Empty;

        /// <summary>
        /// Reads and writes the check box directly, so a value set before showing is what the box
        /// shows.
        /// </summary>
        internal bool AllowDuplicates
        {
            get { return m_allowDuplicatesCheckBox.Checked; }
            set { m_allowDuplicatesCheckBox.Checked = value; }
        }

        internal bool SkipEmptyCells
        {
            get { return m_skipEmptyCellsCheckBox.Checked; }
            set { m_skipEmptyCellsCheckBox.Checked = value; }
        }

        /// <summary>
        /// The title of a level's option dialogs, e.g. "Level 1 - Region"; the level title alone
        /// when there is no column.
        /// </summary>
        internal static string GetTitle(string levelTitle, string columnTitle)
        {
            // A null or empty column title gives the level title alone, and a null level title
            // gives an empty string.
            if (string.IsNullOrEmpty(columnTitle))
            {
                return levelTitle ?? string.Empty;
            }
            // The level title is format argument 0 and the column title argument 1.
            return string.Format(Resources.LevelOptions_Title_Format, levelTitle, columnTitle);
        }
    }
}

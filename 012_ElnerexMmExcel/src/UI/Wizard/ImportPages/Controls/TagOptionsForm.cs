/*
 * Modal dialog that chooses how the tags of one column are grouped: by header cell, by sheet name,
 * into the general group, or into a custom named group. On load it sets the title and the radio
 * labels, fills the combo box with the custom groups, and checks the radio button that matches
 * DataColumn's group type. On OK, closing writes the chosen type and name back into DataColumn,
 * which the caller reads back afterwards. While the choice is being loaded, m_updatingData
 * suppresses UpdateControls, so the combo box is enabled only once, at the end of loading.
 */
using Elnerex.AddInLibrary.Data;
using static Elnerex.MmExcel.Core.ImportLayout;
using Elnerex.MmExcel.Properties;
using Elnerex.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    public class TagOptionsForm : Form
    {
        /// <summary>
        /// Limits only the length of names shown in radio labels. Typed group names use
        /// Marker.DefaultMaxGroupNameLength.
        /// </summary>
        private const int c_maxGroupNameLength = 40;

        private bool m_updatingData;

        private IContainer components;
        private Button m_okButton;
        private ComboBox m_groupComboBox;
        private Elnerex.UI.Controls.RadioButton m_headerCellRadioButton;
        private Elnerex.UI.Controls.RadioButton m_sheetNameRadioButton;
        private Elnerex.UI.Controls.RadioButton m_generalGroupRadioButton;
        private Elnerex.UI.Controls.RadioButton m_customGroupRadioButton;
        private Label m_tagGroupLabel;

        internal string SheetTitle { get; set; } = string.Empty;
        internal string HeaderTitle { get; set; } = string.Empty;
        internal string LevelTitle { get; set; } = string.Empty;
        internal string ColumnTitle { get; set; } = string.Empty;
        /// <summary>
        /// Defaults to an empty sequence, so InitResources can run when the caller sets nothing.
        /// </summary>
        internal IEnumerable<MarkersGroup> CustomMarkersGroups { get; set; } = Enumerable.Empty<MarkersGroup>();

        public TagOptionsForm()
        {
            InitializeComponent();
            m_groupComboBox.MaxLength = Marker.DefaultMaxGroupNameLength;
        }

        internal TagColumn DataColumn { get; set; }

        private void OnLoad(object sender, EventArgs e)
        {
            // The window keeps its designer caption when GetTitle returns null or empty.
            var title = LevelOptionsForm.GetTitle(LevelTitle, ColumnTitle);
            if (!string.IsNullOrEmpty(title))
            {
                Text = title;
            }
            InitResources();
            UpdateData(false);
        }

        private void OnGroupTypeChanged(object sender, EventArgs e)
        {
            UpdateControls();
        }

        private void OnClosed(object sender, FormClosedEventArgs e)
        {
            // Saving happens only for a DialogResult of OK and a close reason of None or
            // UserClosing. Other close reasons discard the choice.
            if (e.CloseReason == CloseReason.None || e.CloseReason == CloseReason.UserClosing)
            {
                if (DialogResult == DialogResult.OK)
                {
                    UpdateData(true);
                }
            }
        }

        private void InitResources()
        {
            // The group with a null or empty Id is treated as the default group. Its name, or the
            // resource text when there is no such group, labels the General option.
            var defaultGroupName = CustomMarkersGroups.FirstOrDefault(g => string.IsNullOrEmpty(g.Id))?.Name ?? Resources.TagDefaultGroupName;
            var defaultName = StringExtensions.Truncate(defaultGroupName, c_maxGroupNameLength, null);
            var headerName = StringExtensions.Truncate(HeaderTitle, c_maxGroupNameLength, null);
            var sheetName = StringExtensions.Truncate(SheetTitle, c_maxGroupNameLength, null);

            m_headerCellRadioButton.Text = string.Format(Resources.TagOption_Header_Format, headerName);
            m_sheetNameRadioButton.Text = string.Format(Resources.TagOption_Sheet_Format, sheetName);
            m_generalGroupRadioButton.Text = string.Format(Resources.TagOption_Default_Format, defaultName);
            PopuletMapTagGroups();
        }

        private void PopuletMapTagGroups()
        {
            m_groupComboBox.Items.Clear();
            // Groups with an empty Id are left out because the General option already covers them.
            // Wrapping each group in MarkersGroupInfo makes the list show its Name.
            m_groupComboBox.Items.AddRange(CustomMarkersGroups
                                            .Where(g => !string.IsNullOrEmpty(g.Id))
                                            .Select(g => new MarkersGroupInfo(g))
                                            .ToArray());
        }

        private void UpdateData(bool save)
        {
            if (save)
            {
                if (m_headerCellRadioButton.Checked)
                {
                    DataColumn.GroupType = TagGroupType.HeaderCell;
                    DataColumn.GroupName = string.Empty;
                }
                else if (m_sheetNameRadioButton.Checked)
                {
                    DataColumn.GroupType = TagGroupType.SheetName;
                    DataColumn.GroupName = string.Empty;
                }
                else if (m_generalGroupRadioButton.Checked)
                {
                    DataColumn.GroupType = TagGroupType.General;
                    DataColumn.GroupName = string.Empty;
                }
                else
                {
                    // The typed or selected name is trimmed. A name of "  " trims to "", so the
                    // column falls back to General with an empty name.
                    DataColumn.GroupType = TagGroupType.CustomGroup;
                    DataColumn.GroupName = m_groupComboBox.Text.Trim();
                    if (string.IsNullOrEmpty(DataColumn.GroupName))
                    {
                        // Если выбранна кастомная группа, но название не задано - ставим default
                        DataColumn.GroupType = TagGroupType.General;
                    }
                }
            }
            else
            {
                using (new RAIIGuard(() => { m_updatingData = true; }, () => { m_updatingData = false; }))
                {
                    // A value outside these four cases leaves the radio buttons as the designer
                    // set them.
                    switch (DataColumn.GroupTypeOrDefault)
                    {
                        case TagGroupType.HeaderCell:
                            m_headerCellRadioButton.Checked = true;
                            m_sheetNameRadioButton.Checked = false;
                            m_generalGroupRadioButton.Checked = false;
                            m_customGroupRadioButton.Checked = false;
                            break;
                        case TagGroupType.SheetName:
                            m_headerCellRadioButton.Checked = false;
                            m_sheetNameRadioButton.Checked = true;
                            m_generalGroupRadioButton.Checked = false;
                            m_customGroupRadioButton.Checked = false;
                            break;
                        case TagGroupType.General:
                            m_headerCellRadioButton.Checked = false;
                            m_sheetNameRadioButton.Checked = false;
                            m_generalGroupRadioButton.Checked = true;
                            m_customGroupRadioButton.Checked = false;
                            break;
                        case TagGroupType.CustomGroup:
                            m_headerCellRadioButton.Checked = false;
                            m_sheetNameRadioButton.Checked = false;
                            m_generalGroupRadioButton.Checked = false;
                            m_customGroupRadioButton.Checked = true;
                            break;
                    }
                    // Items are found by exact Name. A match selects that item; otherwise the
                    // stored name, possibly empty, is put in as free text.
                    var markersGroup = m_groupComboBox.Items.Cast<MarkersGroup>().FirstOrDefault(g => g.Name == DataColumn.GroupName);
                    if (markersGroup != null)
                    {
                        m_groupComboBox.SelectedItem = markersGroup;
                    }
                    else
                    {
                        m_groupComboBox.Text = DataColumn.GroupName;
                    }
                }
            }

            // Runs after the guard has ended, so the combo box's enabled state reflects the radio
            // button just loaded.
            UpdateControls();
        }

        private void UpdateControls()
        {
            // Skips the CheckedChanged calls fired while UpdateData sets the radio buttons one
            // after another.
            if (m_updatingData)
            {
                return;
            }

            // A group name can be entered only when the custom option is selected.
            m_groupComboBox.Enabled = m_customGroupRadioButton.Checked;
        }

        /// <summary>
        /// Copies Id and Name from the source group and shows Name in the combo box. A null Name is
        /// shown as empty text.
        /// </summary>
        private class MarkersGroupInfo : MarkersGroup
        {
            internal MarkersGroupInfo(MarkersGroup group)
            {
                Id = group.Id;
                Name = group.Name;
            }

            public override string ToString()
            {
                return Name ?? string.Empty;
            }
        }

        #region Windows Forms Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(TagOptionsForm));
            m_okButton = new Button();
            m_groupComboBox = new ComboBox();
            m_headerCellRadioButton = new Elnerex.UI.Controls.RadioButton();
            m_sheetNameRadioButton = new Elnerex.UI.Controls.RadioButton();
            m_generalGroupRadioButton = new Elnerex.UI.Controls.RadioButton();
            m_customGroupRadioButton = new Elnerex.UI.Controls.RadioButton();
            m_tagGroupLabel = new Label();
            SuspendLayout();
            // 
            // m_okButton
            // 
            resources.ApplyResources(m_okButton, "m_okButton");
            m_okButton.DialogResult = DialogResult.OK;
            m_okButton.Name = "m_okButton";
            m_okButton.UseVisualStyleBackColor = true;
            // 
            // m_groupComboBox
            // 
            resources.ApplyResources(m_groupComboBox, "m_groupComboBox");
            m_groupComboBox.FormattingEnabled = true;
            m_groupComboBox.Name = "m_groupComboBox";
            // 
            // m_headerCellRadioButton
            // 
            resources.ApplyResources(m_headerCellRadioButton, "m_headerCellRadioButton");
            m_headerCellRadioButton.AutoSizeMode = Elnerex.UI.Controls.RadioButton.ButtonAutoSizeMode.GrowAndShrink;
            m_headerCellRadioButton.Name = "m_headerCellRadioButton";
            m_headerCellRadioButton.TabStop = true;
            m_headerCellRadioButton.UseVisualStyleBackColor = true;
            m_headerCellRadioButton.CheckedChanged += OnGroupTypeChanged;
            // 
            // m_sheetNameRadioButton
            // 
            resources.ApplyResources(m_sheetNameRadioButton, "m_sheetNameRadioButton");
            m_sheetNameRadioButton.AutoSizeMode = Elnerex.UI.Controls.RadioButton.ButtonAutoSizeMode.GrowAndShrink;
            m_sheetNameRadioButton.Name = "m_sheetNameRadioButton";
            m_sheetNameRadioButton.TabStop = true;
            m_sheetNameRadioButton.UseVisualStyleBackColor = true;
            m_sheetNameRadioButton.CheckedChanged += OnGroupTypeChanged;
            // 
            // m_generalGroupRadioButton
            // 
            resources.ApplyResources(m_generalGroupRadioButton, "m_generalGroupRadioButton");
            m_generalGroupRadioButton.AutoSizeMode = Elnerex.UI.Controls.RadioButton.ButtonAutoSizeMode.GrowAndShrink;
            m_generalGroupRadioButton.Name = "m_generalGroupRadioButton";
            m_generalGroupRadioButton.TabStop = true;
            m_generalGroupRadioButton.UseVisualStyleBackColor = true;
            m_generalGroupRadioButton.CheckedChanged += OnGroupTypeChanged;
            // 
            // m_customGroupRadioButton
            // 
            resources.ApplyResources(m_customGroupRadioButton, "m_customGroupRadioButton");
            m_customGroupRadioButton.Name = "m_customGroupRadioButton";
            m_customGroupRadioButton.TabStop = true;
            m_customGroupRadioButton.UseVisualStyleBackColor = true;
            m_customGroupRadioButton.CheckedChanged += OnGroupTypeChanged;
            // 
            // m_tagGroupLabel
            // 
            resources.ApplyResources(m_tagGroupLabel, "m_tagGroupLabel");
            m_tagGroupLabel.Name = "m_tagGroupLabel";
            // 
            // TagOptionsForm
            // 
            AcceptButton = m_okButton;
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(m_tagGroupLabel);
            Controls.Add(m_customGroupRadioButton);
            Controls.Add(m_generalGroupRadioButton);
            Controls.Add(m_sheetNameRadioButton);
            Controls.Add(m_headerCellRadioButton);
            Controls.Add(m_groupComboBox);
            Controls.Add(m_okButton);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "TagOptionsForm";
            ShowIcon = false;
            ShowInTaskbar = false;
            FormClosed += OnClosed;
            Load += OnLoad;
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
    }
}

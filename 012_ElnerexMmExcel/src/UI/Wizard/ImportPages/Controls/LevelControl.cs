/*
 * One level of the import layout as a row: a title, the grid column its topics come from, buttons
 * to add a data column, open the level options and remove the level, and a top-down panel of
 * DataColumnControls below. UpdateData(false) fills the combo from Level and rebuilds the panel
 * with one factory-built control per entry of Level.Data. Each child is wired to this control and
 * gets the same columns, settings and grid reader. UpdateData(true) saves each child first, then
 * replaces Level.Data with their columns in panel order. The remove button only raises
 * RemoveEvent; data columns are removed here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Properties;
using Elnerex.UI;
using static Elnerex.MmExcel.Core.ImportLayout;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    /// <summary>
    /// Represents a <see cref="DataControl"/> for a <see cref="Level"/>: the column its topics are
    /// read from, its options and the data columns of the level, each in a <see cref="DataColumnControl"/>.
    /// </summary>
    public class LevelControl : DataControl
    {
        private bool m_updatingData;
        /// <summary>
        /// Builds the data column controls and disposes the ones the user removes.
        /// </summary>
        private readonly IDataControlFactory m_factory = new DataControlFactory();

        private TableLayoutPanel m_layoutPanel;
        private Label m_titleLabel;
        private Elnerex.UI.Controls.ComboBox m_columnComboBox;
        private Button m_addButton;
        private Button m_settingsButton;
        private Button m_removeButton;
        private FlowLayoutPanel m_dataPanel;

        public LevelControl()
        {
            InitializeComponent();
            // The buttons share one image list, in which each LevelCommands value is the index of
            // its image.
            var smallImages = AssetsManager.GetLevelCommandsSmallImages();
            FlatButton(m_addButton, smallImages, (int)LevelCommands.Add);
            FlatButton(m_settingsButton, smallImages, (int)LevelCommands.Settings);
            FlatButton(m_removeButton, smallImages, (int)LevelCommands.Remove);
        }

        /// <summary>
        /// Occurs when the level asks to be removed.
        /// </summary>
        internal event Action<LevelControl> RemoveEvent;

        /// <summary>
        /// Must be set before UpdateData, which reads and writes it.
        /// </summary>
        internal Level Level { get; set; }

        /// <summary>
        /// The level's title, e.g. "Level 1".
        /// </summary>
        public override string Text
        {
            get { return m_titleLabel.Text; }
            set { m_titleLabel.Text = value; }
        }

        internal bool IsLevelControlEnabled => Enabled;

        /// <summary>
        /// A snapshot list, so callers can remove controls while going through it.
        /// </summary>
        internal IEnumerable<DataColumnControl> CurrentDataColumnsControls => m_dataPanel.Controls.OfType<DataColumnControl>().ToList();

        internal ImportWizard.DataColumnInfo CurrentDataColumn => GetCurrentDataColumn(m_columnComboBox);

        /// <summary>
        /// Shows the image of the list at the index on a flat button, with no border.
        /// </summary>
        internal static void FlatButton(Button button, ImageList images, int index)
        {
            button.FlatStyle = FlatStyle.Flat;
            button.FlatAppearance.BorderSize = 0;
            button.ImageList = images;
            button.ImageIndex = index;
            // The text is cleared so that only the image shows on the 22-pixel button.
            button.Text = string.Empty;
        }

        internal override void UpdateData(bool save)
        {
            if (save)
            {
                var column = CurrentDataColumn;
                if (column != null)
                {
                    // When the combo text names no column, the level keeps its previous grid
                    // index.
                    Level.GridIndex = column.GridIndex;
                }
                // Every child saves before its DataColumn is read, so Level.Data receives the
                // edited columns in the panel's top-down order.
                CurrentDataColumnsControls.ForEach(control => control.UpdateData(true));
                Level.Data = CurrentDataColumnsControls.Select(control => control.DataColumn).ToList();
            }
            else
            {
                using (new RAIIGuard(() => { m_updatingData = true; }, () => { m_updatingData = false; }))
                {
                    if (m_columnComboBox.PostponedItems?.Populated ?? false)
                    {
                        m_columnComboBox.Items.Clear();
                    }
                    m_columnComboBox.PostponedItems = new Elnerex.UI.Controls.ComboBox.Postpone { Items = AccessibleColumns };
                    m_columnComboBox.Text = AccessibleColumns.FirstOrDefault(c => c.GridIndex == Level.GridIndex)?.ToString() ?? string.Empty;

                    // Copied to a list first, because disposing a WinForms control removes it from
                    // its parent's Controls while the loop runs.
                    m_dataPanel.Controls.Cast<Control>().ToList().ForEach(control => control.Dispose());
                    m_dataPanel.Controls.Clear();
                    // One control per entry of Level.Data, in list order.
                    Level.Data.ForEach(column => AddDataColumnControl(column));
                }
            }
        }

        internal override bool ValidateData()
        {
            bool success = CurrentDataColumn != null;
            if (!success)
            {
                // Focus moves to the level's combo before the tooltip shows.
                m_columnComboBox.Select();
                m_columnComboBox.ShowBallonTooltip(string.Empty, Settings.Layout.Orientation == GridOrientation.Vertical
                    ? Resources.Error_InvalidColumnName : Resources.Error_InvalidRowName);
                return false;
            }
            // Children are checked only after the level's own column passes, and All stops at the
            // first child that fails, so a single tooltip shows at a time.
            return CurrentDataColumnsControls.All(control => control.ValidateData());
        }

        internal override void UpdateControls()
        {
            // Level options count as advanced; with Settings.Options null the button stays hidden.
            m_settingsButton.Visible = Settings.Options?.ShowAdvancedOptions ?? false;
            CurrentDataColumnsControls.ForEach(control => control.UpdateControls());
        }

        /// <summary>
        /// Adds a property column for the first grid column that no column of the level reads yet.
        /// </summary>
        internal DataColumnControl AddDataColumn()
        {
            // The level's own grid index is counted as used. With the level on 0 and data columns
            // on 1 and 2, the first accessible column outside {0, 1, 2} is picked, and when every
            // column is taken the first accessible column is used.
            var used = new HashSet<int>(CurrentDataColumnsControls.Select(c => c.DataColumn.GridIndex)) { Level.GridIndex };
            var info = AccessibleColumns.FirstOrDefault(c => !used.Contains(c.GridIndex)) ?? AccessibleColumns.FirstOrDefault();
            var control = AddDataColumnControl(ImportWizard.BuildDefaultDataColumn(ImportColumnType.Property, info, Settings.Options));
            CurrentDataColumnsControls.ForEach(c => c.UpdateControls());
            return control;
        }

        private DataColumnControl AddDataColumnControl(DataColumn column)
        {
            // The cast assumes the factory returns a DataColumnControl for a data column; any
            // other control type throws InvalidCastException.
            var control = (DataColumnControl)m_factory.Build(column);
            // Columns, settings and reader are assigned before the control is loaded, since its
            // UpdateData(false) and UpdateControls run against them.
            control.AccessibleColumns = AccessibleColumns;
            control.Settings = Settings;
            control.GridReader = GridReader;
            control.ParentLevelControl = this;
            control.RemoveEvent += OnRemoveDataColumn;
            m_dataPanel.Controls.Add(control);
            control.UpdateData(false);
            control.UpdateControls();
            return control;
        }

        private void OnRemoveDataColumn(DataColumnControl control)
        {
            // The control leaves the panel at once; Level.Data still lists its column until the
            // next UpdateData(true).
            m_dataPanel.Controls.Remove(control);
            m_factory.Dispose(control);
            CurrentDataColumnsControls.ForEach(c => c.UpdateControls());
        }

        private void OnAddClick(object sender, EventArgs e)
        {
            AddDataColumn();
        }

        private void OnRemoveClick(object sender, EventArgs e)
        {
            // The owner of the level removes it; this control removes nothing itself.
            RemoveEvent?.Invoke(this);
        }

        private void OnSettingsClick(object sender, EventArgs e)
        {
            // The dialog starts from the level's current options, and its title joins the level
            // title with the combo's current text.
            using (var form = new LevelOptionsForm
            {
                LevelTitle = Text,
                ColumnTitle = m_columnComboBox.Text,
                AllowDuplicates = Level.AllowDuplicates,
                SkipEmptyCells = Level.SkipEmptyCells
            })
            {
                // The options are copied back only on OK; Cancel leaves the level unchanged.
                if (form.ShowDialog(this, m_settingsButton) == DialogResult.OK)
                {
                    Level.AllowDuplicates = form.AllowDuplicates;
                    Level.SkipEmptyCells = form.SkipEmptyCells;
                }
            }
        }

        /// <summary>
        /// Five columns: title, combo box (takes the remaining width) and three fixed buttons; the
        /// data panel sits in row 1 and spans columns 1 to 4, so it lines up under the combo.
        /// </summary>
        private void InitializeComponent()
        {
            m_layoutPanel = new TableLayoutPanel();
            m_titleLabel = new Label();
            m_columnComboBox = new Elnerex.UI.Controls.ComboBox();
            m_addButton = new Button();
            m_settingsButton = new Button();
            m_removeButton = new Button();
            m_dataPanel = new FlowLayoutPanel();
            m_layoutPanel.SuspendLayout();
            SuspendLayout();
            // 
            // m_layoutPanel
            // 
            m_layoutPanel.AutoSize = true;
            m_layoutPanel.ColumnCount = 5;
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle());
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle());
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle());
            m_layoutPanel.ColumnStyles.Add(new ColumnStyle());
            m_layoutPanel.Controls.Add(m_titleLabel, 0, 0);
            m_layoutPanel.Controls.Add(m_columnComboBox, 1, 0);
            m_layoutPanel.Controls.Add(m_addButton, 2, 0);
            m_layoutPanel.Controls.Add(m_settingsButton, 3, 0);
            m_layoutPanel.Controls.Add(m_removeButton, 4, 0);
            m_layoutPanel.Controls.Add(m_dataPanel, 1, 1);
            m_layoutPanel.SetColumnSpan(m_dataPanel, 4);
            m_layoutPanel.Dock = DockStyle.Fill;
            m_layoutPanel.Name = "m_layoutPanel";
            m_layoutPanel.RowCount = 2;
            // 
            // m_titleLabel
            // 
            m_titleLabel.Anchor = AnchorStyles.Left;
            m_titleLabel.AutoSize = true;
            m_titleLabel.Name = "m_titleLabel";
            // 
            // m_columnComboBox
            // 
            m_columnComboBox.AutoCompleteMode = AutoCompleteMode.Suggest;
            m_columnComboBox.AutoCompleteSource = AutoCompleteSource.ListItems;
            m_columnComboBox.Dock = DockStyle.Fill;
            m_columnComboBox.IntegralHeight = false;
            m_columnComboBox.MaxDropDownItems = 10;
            m_columnComboBox.Name = "m_columnComboBox";
            m_columnComboBox.TabIndex = 0;
            // 
            // m_addButton, m_settingsButton, m_removeButton
            // 
            foreach (var button in new[] { m_addButton, m_settingsButton, m_removeButton })
            {
                button.MaximumSize = new System.Drawing.Size(22, 22);
                button.MinimumSize = new System.Drawing.Size(22, 22);
                button.Size = new System.Drawing.Size(22, 22);
                button.TabStop = false;
                button.UseVisualStyleBackColor = false;
            }
            m_addButton.Name = "m_addButton";
            m_addButton.Click += OnAddClick;
            m_settingsButton.Name = "m_settingsButton";
            m_settingsButton.Click += OnSettingsClick;
            m_removeButton.Name = "m_removeButton";
            m_removeButton.Click += OnRemoveClick;
            // 
            // m_dataPanel
            // 
            m_dataPanel.AutoSize = true;
            m_dataPanel.FlowDirection = FlowDirection.TopDown;
            m_dataPanel.WrapContents = false;
            m_dataPanel.Dock = DockStyle.Fill;
            m_dataPanel.Name = "m_dataPanel";
            // 
            // LevelControl
            // 
            AutoScaleMode = AutoScaleMode.Font;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            Controls.Add(m_layoutPanel);
            Margin = new Padding(0, 0, 0, 6);
            MinimumSize = new System.Drawing.Size(420, 0);
            Name = "LevelControl";
            m_layoutPanel.ResumeLayout(false);
            m_layoutPanel.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}

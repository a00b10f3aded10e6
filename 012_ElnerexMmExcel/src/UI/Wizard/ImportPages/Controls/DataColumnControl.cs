/*
 * Edits one non-topic import column inside a level. A menu button picks the column's
 * ImportColumnType, and a type-specific AttributeControl, placed in the second row of the layout
 * panel, edits the rest. Picking a menu item saves the current editor's data, then reuses or
 * replaces the editor for the chosen type. It then refreshes this control and its sibling columns,
 * which keeps each task-date type to one column per level. Deletion asks CanRemoveEvent first and
 * then raises RemoveEvent so the owner removes the control. UpdateData, ValidateData,
 * UpdateControls and UpdateColors pass on to the current editor when there is one.
 */
using Elnerex.MmExcel.Core;
using static Elnerex.MmExcel.Core.ImportLayout;
using Elnerex.UI;
using System;
using System.Linq;
using System.Windows.Forms;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls
{
    /// <summary>
    /// Represents a <see cref="DataControl"/> for <see cref="DataColumn"/> other than <see cref="ImportColumnType.Topic"/>. 
    /// </summary>
    public partial class DataColumnControl : DataControl
    {
        /// <summary>
        /// The type-specific editor in row 1, column 0 of m_layoutPanel. It is null until
        /// PopulateDataColumnControl builds one, and it stays null for a type that has no editor.
        /// </summary>
        private AttributeControl m_attributeControl;
        /// <summary>
        /// When true, OnDataTypeChanged ignores type menu clicks.
        /// </summary>
        private bool m_updatingData;

        public DataColumnControl()
        {
            InitializeComponent();
            // Runs after InitializeComponent because it styles m_deleteButton and fills
            // m_typeMenu, which only exist once the designer code has run.
            InitResources();
        }

        /// <summary>
        /// Event handler used to recover whether or not this <see cref="DataColumnControl"/> can be removed.
        /// </summary>
        /// <param name="levelControl">the <see cref="DataColumnControl"/> that is asked this question.</param>
        /// <returns><c>true</c> if this <see cref="DataColumnControl"/> can be removed, otherwise <c>false</c>.</returns>
        internal delegate bool CanRemoveEventHandler(DataColumnControl levelControl);

        /// <summary>
        /// Occurs to know whether or not this <see cref="DataColumnControl"/> can be removed.
        /// </summary>
        internal event CanRemoveEventHandler CanRemoveEvent;

        /// <summary>
        /// Event handler used to request this <see cref="DataColumnControl"/>'s removal.
        /// </summary>
        /// <param name="levelControl">the <see cref="DataColumnControl"/> to remove.</param>
        internal delegate void RemoveEventHandler(DataColumnControl levelControl);

        /// <summary>
        /// Occurs when this <see cref="DataColumnControl"/> should remove itself
        /// </summary>
        internal event RemoveEventHandler RemoveEvent;

        /// <summary>
        /// <see cref="Control.ParentForm"/>'s <see cref="LevelControl"/>.
        /// </summary>
        internal LevelControl ParentLevelControl { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="Core.ImportLayout.DataColumn"/>.
        /// </summary>
        internal DataColumn DataColumn { get; set; }

        /// <summary>
        /// Gets the <see cref="ImportColumnType"/>.
        /// </summary>
        internal ImportColumnType Type => DataColumn?.Type ?? ImportColumnType.Topic;

        /// <summary>
        /// Gets the current <see cref="Level.Title"/>.
        /// </summary>
        internal string CurrentLevelTitle => ParentLevelControl?.Text ?? string.Empty;

        /// <summary>
        /// Gets a <see cref="bool"/> indicating if this <see cref="DataColumnControl"/> is enabled.
        /// </summary>
        internal bool IsDataColumnControlEnabled => ParentLevelControl?.IsLevelControlEnabled ?? true;

        internal override void UpdateData(bool save)
        {
            // Saving pushes the editor's edits into its own DataColumn. Loading rebuilds or
            // reloads the editor from DataColumn.
            if (save)
            {
                m_attributeControl?.UpdateData(save);
            }
            else
            {
                // Loading dereferences DataColumn, so it must be set first, for example by
                // DataControlFactory.
                PopulateDataColumnControl(DataColumn.Type);
            }
        }

        internal override bool ValidateData()
        {
            // Without an editor the column counts as invalid, not valid.
            return m_attributeControl?.ValidateData() ?? false;
        }

        internal override void UpdateControls()
        {
            var enabled = IsDataColumnControlEnabled;

            // With no subscriber the control counts as removable. With several subscribers, only
            // the last handler's result is used.
            m_deleteButton.Enabled = enabled && (CanRemoveEvent?.Invoke(this) ?? true);

            // The menu is refreshed before it is enabled, so its visible and checked items match
            // the current sibling columns.
            UpdateDataColumnTypesMenu();

            m_typeMenu.Enabled = enabled;
            m_typeButton.Enabled = enabled;

            m_attributeControl?.UpdateControls();
        }

        internal override void UpdateColors()
        {
            // Setting the border to the back color makes the flat buttons show no visible frame.
            m_deleteButton.FlatAppearance.BorderColor = BackColor;
            m_typeButton.FlatAppearance.BorderColor = BackColor;

            m_attributeControl?.UpdateColors();
        }

        private void OnDeleteClick(object sender, EventArgs e)
        {
            // Removability is checked again at click time, not taken from the button's enabled
            // state.
            if (CanRemoveEvent?.Invoke(this) ?? true)
            {
                RemoveEvent?.Invoke(this);
            }
        }

        private void OnDataTypeChanged(object sender, EventArgs e)
        {
            if (m_updatingData)
            {
                return;
            }

            // Only clicks from ToolStripMenuItem senders are handled; any other sender is ignored.
            switch (sender)
            {
                case ToolStripMenuItem menuItem:
                    // The whole editor swap runs between SuspendDrawing and ResumeDrawing(true).
                    using (new RAIIGuard(() => this.SuspendDrawing(), () => this.ResumeDrawing(true)))
                    {
                        m_typeButton.Text = menuItem.Text;
                        var type = (ImportColumnType)menuItem.Tag;
                        // The old editor's edits are saved before it is replaced. With no editor,
                        // the null Type differs from any type, but UpdateData(true) then does
                        // nothing. When the type is unchanged, nothing is saved and the existing
                        // editor is reloaded from DataColumn.
                        if (type != m_attributeControl?.Type)
                        {
                            UpdateData(true);
                        }
                        PopulateDataColumnControl(type);
                        UpdateControls();
                        // Siblings must be refreshed because their task-date menu items depend on
                        // this column's type. For example, choosing TaskDueDate here hides
                        // TaskDueDate in the other columns' menus.
                        UpdateParentLevelSiblingsControls();
                    }
                    break;
            }
        }

        private void InitResources()
        {
            var smallImages = AssetsManager.GetLevelCommandsSmallImages();
            // The delete button takes image 2 of the level-command small images.
            LevelControl.FlatButton(m_deleteButton, smallImages, 2);

            PopulateDataColumnTypes();
        }

        private void PopulateDataColumnTypes()
        {
            m_typeMenu.Items.Clear();
            // Builds one item for each ImportColumnType value except Topic. The Tag holds the enum
            // value, which OnDataTypeChanged and UpdateDataColumnTypeMenuItem read back.
            m_typeMenu.Items.AddRange(typeof(ImportColumnType).GetEnumValues().Cast<ImportColumnType>()
                                                              .Where(type => type != ImportColumnType.Topic)
                                                              .Select(type => new ToolStripMenuItem(ImportDataColumn.GetTypeTitle(type))
                                                              {
                                                                  AutoSize = true,
                                                                  Checked = false,
                                                                  CheckState = CheckState.Unchecked,
                                                                  Tag = type
                                                              }).ToArray());
            // The handler is attached only to the new items, because the old items were removed by
            // Clear.
            m_typeMenu.Items.Cast<ToolStripMenuItem>().ForEach(item => item.Click += OnDataTypeChanged);
        }

        private void UpdateParentLevelSiblingsControls()
        {
            // ParentLevelControl must be set; each sibling other than this one refreshes its own
            // menu and buttons.
            ParentLevelControl.CurrentDataColumnsControls.Where(control => !ReferenceEquals(control, this)).ForEach(control => control.UpdateControls());
        }

        private void UpdateDataColumnTypesMenu()
        {
            m_typeMenu.Items.Cast<ToolStripMenuItem>().ForEach(menuItem => UpdateDataColumnTypeMenuItem(menuItem));
        }

        private void UpdateDataColumnTypeMenuItem(ToolStripMenuItem menuItem)
        {
            var type = (ImportColumnType)menuItem.Tag;

            var enabled = true;
            var visible = true;

            // When DataColumn is null, Type falls back to Topic, which has no menu item, so no
            // item is checked.
            var check = type == Type;

            switch (type)
            {
                case ImportColumnType.TaskDueDate:
                case ImportColumnType.TaskStartDate:
                    // Only other columns count. Example: column A is TaskDueDate and column B is
                    // Note. B's menu hides TaskDueDate, while A keeps it checked because A is
                    // excluded from the search.
                    var taskDateColumnAlreadyExist = ParentLevelControl.CurrentDataColumnsControls.Where(control => !ReferenceEquals(control, this))
                                                                                                   .Any(control => control.Type == type);
                    enabled = !taskDateColumnAlreadyExist;
                    visible = !taskDateColumnAlreadyExist;
                    break;
            }

            // A disabled control disables every item. Visibility depends only on the task-date
            // rule.
            menuItem.Enabled = IsDataColumnControlEnabled && enabled;
            menuItem.Visible = visible;
            menuItem.Checked = check;
            menuItem.CheckState = check ? CheckState.Checked : CheckState.Unchecked;

            if (check)
            {
                // The button caption follows the checked item, so it always shows the current
                // type's title.
                m_typeButton.Text = menuItem.Text;
            }
        }

        private void PopulateDataColumnControl(ImportColumnType type)
        {
            // Same type: the editor is kept but rebound to DataColumn, which may have been swapped
            // by DataControlFactory.Recycle, then reloaded and refreshed.
            if (m_attributeControl != null && m_attributeControl.Type == type)
            {
                UpdateAttributeControl(m_attributeControl, DataColumn);
                m_attributeControl.UpdateData(false);
                m_attributeControl.UpdateControls();
            }
            else
            {
                var currentAttributeControl = m_attributeControl;

                var dataColumn = DataColumn;
                // A default column is built when there is none or its type differs. It keeps the
                // old GridIndex, or 0 if there was no column. dataColumnInfo is null when no
                // accessible column has that index.
                if (dataColumn == null || dataColumn.Type != type)
                {
                    // Example: switching a Note column at GridIndex 3 to Tag builds a default
                    // TagColumn for the accessible column whose GridIndex is 3.
                    var gridIndex = dataColumn?.GridIndex ?? 0;
                    var dataColumnInfo = AccessibleColumns.FirstOrDefault(c => c.GridIndex == gridIndex);
                    dataColumn = ImportWizard.BuildDefaultDataColumn(type, dataColumnInfo, Settings.Options);
                }

                var attributeControl = BuildAttributeControl(dataColumn);
                m_attributeControl = attributeControl;
                // The new editor and column are stored before the old editor is torn down, so
                // later calls see only the new pair.
                DataColumn = dataColumn;

                if (currentAttributeControl != null)
                {
                    // The old editor is taken out of the panel and unlinked from this control
                    // before it is disposed.
                    m_layoutPanel.Controls.Remove(currentAttributeControl);
                    currentAttributeControl.ParentColumnControl = null;
                    currentAttributeControl.Dispose();
                    currentAttributeControl = null;
                }

                // BuildAttributeControl returns null for types it has no case for, and then row 1
                // stays empty.
                if (attributeControl != null)
                {
                    // Goes in row 1, column 0, below the type button and beside the delete
                    // button's column.
                    m_layoutPanel.Controls.Add(attributeControl, 0, 1);
                    attributeControl.Dock = DockStyle.Fill;
                    attributeControl.TabIndex = 1;
                    // Data is loaded only after the editor is placed and docked.
                    attributeControl.UpdateData(false);
                    attributeControl.UpdateControls();
                }
            }
        }

        /// <summary>
        /// Creates the editor class that matches dataColumn.Type, links it back through
        /// ParentColumnControl and binds it through UpdateAttributeControl. Returns null for any
        /// other type.
        /// </summary>
        private AttributeControl BuildAttributeControl(DataColumn dataColumn)
        {
            AttributeControl attributeControl = null;

            switch (dataColumn.Type)
            {
                case ImportColumnType.Property:
                    attributeControl = new PropertyControl
                    {
                        ParentColumnControl = this
                    };
                    break;

                case ImportColumnType.Note:
                    attributeControl = new NoteControl
                    {
                        ParentColumnControl = this
                    };
                    break;

                case ImportColumnType.TaskStartDate:
                case ImportColumnType.TaskDueDate:
                    var taskDateControl = new TaskDateControl
                    {
                        ParentColumnControl = this
                    };
                    // One TaskDateControl class serves both start and due dates; SetDateType tells
                    // it which one it edits.
                    taskDateControl.SetDateType(dataColumn.Type);
                    attributeControl = taskDateControl;
                    break;

                case ImportColumnType.Link:
                    attributeControl = new HyperlinkControl
                    {
                        ParentColumnControl = this
                    };
                    break;

                case ImportColumnType.Tag:
                    attributeControl = new TagControl
                    {
                        ParentColumnControl = this
                    };
                    break;

                case ImportColumnType.TaskResource:
                    attributeControl = new TaskResourceControl
                    {
                        ParentColumnControl = this
                    };
                    break;

                default:
                    break;
            }

            if (attributeControl != null)
            {
                UpdateAttributeControl(attributeControl, dataColumn);
            }

            return attributeControl;
        }

        /// <summary>
        /// Gives the editor the column cast to its concrete class, plus AccessibleColumns, Settings
        /// and GridReader. attributeControl must be the class BuildAttributeControl makes for
        /// dataColumn.Type. Otherwise the as cast gives null and the first assignment throws.
        /// </summary>
        private void UpdateAttributeControl(AttributeControl attributeControl, DataColumn dataColumn)
        {
            switch (dataColumn.Type)
            {
                case ImportColumnType.Property:
                    (attributeControl as PropertyControl).DataColumn = dataColumn as PropertyColumn;
                    (attributeControl as PropertyControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as PropertyControl).Settings = Settings;
                    (attributeControl as PropertyControl).GridReader = GridReader;
                    break;

                case ImportColumnType.Note:
                    (attributeControl as NoteControl).DataColumn = dataColumn as NoteColumn;
                    (attributeControl as NoteControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as NoteControl).Settings = Settings;
                    (attributeControl as NoteControl).GridReader = GridReader;
                    break;

                case ImportColumnType.TaskStartDate:
                case ImportColumnType.TaskDueDate:
                    (attributeControl as TaskDateControl).DataColumn = dataColumn as TaskDateColumn;
                    (attributeControl as TaskDateControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as TaskDateControl).Settings = Settings;
                    (attributeControl as TaskDateControl).GridReader = GridReader;
                    break;

                case ImportColumnType.Link:
                    (attributeControl as HyperlinkControl).DataColumn = dataColumn as HyperlinkColumn;
                    (attributeControl as HyperlinkControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as HyperlinkControl).Settings = Settings;
                    (attributeControl as HyperlinkControl).GridReader = GridReader;
                    break;

                case ImportColumnType.Tag:
                    (attributeControl as TagControl).DataColumn = dataColumn as TagColumn;
                    (attributeControl as TagControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as TagControl).Settings = Settings;
                    (attributeControl as TagControl).GridReader = GridReader;
                    break;

                case ImportColumnType.TaskResource:
                    (attributeControl as TaskResourceControl).DataColumn = dataColumn as TaskResourceColumn;
                    (attributeControl as TaskResourceControl).AccessibleColumns = AccessibleColumns;
                    (attributeControl as TaskResourceControl).Settings = Settings;
                    (attributeControl as TaskResourceControl).GridReader = GridReader;
                    break;

                default:
                    break;
            }
        }
    }
}

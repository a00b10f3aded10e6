/*
 * The wizard page that lists the layout's levels as LevelControls, top to bottom in a scrolling
 * panel, with a button at the bottom that adds a level. Settings, GridReader and AccessibleColumns
 * must be set before UpdateData(false), which passes them to each level control it builds. Saving
 * has each level save first, then replaces Settings.Layout.Levels with their levels in panel
 * order. Adding or removing a level reaches the layout only at the next save. Level titles are
 * renumbered after every rebuild, add and remove.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Elnerex.IO.Grid;
using Elnerex.MmExcel.Core;
using Elnerex.MmExcel.Properties;
using Elnerex.MmExcel.UI.Wizard.ImportPages.Controls;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages
{
    /// <summary>
    /// The wizard's page of the layout: one <see cref="LevelControl"/> per level, in order.
    /// </summary>
    public class DataPageControl : UserControl
    {
        /// <summary>
        /// Builds the level controls and disposes them on rebuild and removal.
        /// </summary>
        private readonly IDataControlFactory m_factory = new DataControlFactory();
        private readonly FlowLayoutPanel m_levelsPanel;
        private readonly Button m_addLevelButton;

        public DataPageControl()
        {
            m_levelsPanel = new FlowLayoutPanel
            {
                AutoScroll = true,
                Dock = DockStyle.Fill,
                FlowDirection = FlowDirection.TopDown,
                WrapContents = false,
                Name = "m_levelsPanel"
            };
            m_addLevelButton = new Button { AutoSize = true, Dock = DockStyle.Bottom, Name = "m_addLevelButton", Text = Resources.Wizard_AddLevel };
            m_addLevelButton.Click += (s, e) => AddLevel();
            Controls.Add(m_levelsPanel);
            Controls.Add(m_addLevelButton);
            Name = "DataPageControl";
        }

        internal ImportSettings Settings { get; set; }
        internal IGridReader GridReader { get; set; }
        internal List<ImportWizard.DataColumnInfo> AccessibleColumns { get; set; }

        internal IEnumerable<LevelControl> LevelControls => m_levelsPanel.Controls.OfType<LevelControl>().ToList();

        /// <summary>
        /// Saves the controls into the layout's levels, or (save false) builds the controls of the
        /// layout's levels.
        /// </summary>
        internal void UpdateData(bool save)
        {
            if (save)
            {
                // Each level saves its own column and data columns before the list of levels is
                // read.
                LevelControls.ForEach(control => control.UpdateData(true));
                Settings.Layout.Levels = LevelControls.Select(control => control.Level).ToList();
            }
            else
            {
                // The old level controls are disposed through the factory before the panel is
                // cleared; LevelControls is a snapshot, so the panel can change during the loop.
                LevelControls.ForEach(control => m_factory.Dispose(control));
                m_levelsPanel.Controls.Clear();
                Settings.Layout.Levels.ForEach(level => AddLevelControl(level));
                UpdateTitles();
            }
        }

        internal bool ValidateData()
        {
            return LevelControls.All(control => control.ValidateData());
        }

        internal void UpdateControls()
        {
            LevelControls.ForEach(control => control.UpdateControls());
        }

        /// <summary>
        /// Adds a level for the first grid column that no level reads yet.
        /// </summary>
        internal LevelControl AddLevel()
        {
            // Only the levels' own grid indices count as used; the columns of data columns are not
            // considered.
            var used = new HashSet<int>(LevelControls.Select(c => c.Level.GridIndex));
            var info = AccessibleColumns.FirstOrDefault(c => !used.Contains(c.GridIndex)) ?? AccessibleColumns.FirstOrDefault();
            // The cast assumes that a default Topic column is a Level.
            var control = AddLevelControl((ImportLayout.Level)ImportWizard.BuildDefaultDataColumn(ImportColumnType.Topic, info, Settings.Options));
            UpdateTitles();
            return control;
        }

        private LevelControl AddLevelControl(ImportLayout.Level level)
        {
            var control = (LevelControl)m_factory.Build(level);
            control.AccessibleColumns = AccessibleColumns;
            control.Settings = Settings;
            control.GridReader = GridReader;
            control.RemoveEvent += OnRemoveLevel;
            m_levelsPanel.Controls.Add(control);
            control.UpdateData(false);
            control.UpdateControls();
            return control;
        }

        private void OnRemoveLevel(LevelControl control)
        {
            m_levelsPanel.Controls.Remove(control);
            m_factory.Dispose(control);
            UpdateTitles();
        }

        private void UpdateTitles()
        {
            // Titles follow panel order and count from 1, so after the second of three levels is
            // removed, the third one is titled as level 2.
            LevelControls.ForEach((control, index) => { control.Text = string.Format(Resources.ColumnTitle_Level_Format, index + 1); });
        }
    }
}

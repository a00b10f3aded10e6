/*
 * Base user control for the data page's controls: it holds the column list, import settings and
 * grid reader set from outside, offers virtual hooks for subclasses to override, and works out
 * which data column a combo box refers to.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Elnerex.IO.Grid;
using Elnerex.MmExcel.Core;

namespace Elnerex.MmExcel.UI.Wizard.ImportPages.Controls {

    /// <summary>
    /// Base class for controls in <see cref="DataPageControl"/>
    /// </summary>
    public partial class DataControl : UserControl {

        public DataControl() {
            InitializeComponent();
        }

        [DefaultValue(null)]
        internal List<ImportWizard.DataColumnInfo> AccessibleColumns { get; set; }

        [DefaultValue(null)]
        internal ImportSettings Settings { get; set; }

        [DefaultValue(null)]
        internal IGridReader GridReader { get; set; }

        internal virtual void UpdateData( bool save ) { }

        /// <summary>
        /// The base reports invalid unless a subclass overrides this.
        /// </summary>
        internal virtual bool ValidateData() { return false; }

        internal virtual void UpdateControls() { }

        internal virtual void UpdateColors() { }

        internal ImportWizard.DataColumnInfo GetCurrentDataColumn( ComboBox columnComboBox ) {
            ImportWizard.DataColumnInfo dataColumn = columnComboBox.SelectedItem as ImportWizard.DataColumnInfo;

            // With no column selected, the typed text is matched without regard to case, so
            // "price" finds a column described as "Price"; AccessibleColumns must be set by then.
            if (dataColumn == null) {
                var columnName = columnComboBox.Text;
                dataColumn = AccessibleColumns.FirstOrDefault(columnInfo => String.Compare(columnInfo.Description, columnName, StringComparison.OrdinalIgnoreCase) == 0);
                // The header title is tried only if no description matched, and null is returned
                // if neither matches.
                if (dataColumn == null) {
                    dataColumn = AccessibleColumns.FirstOrDefault(columnInfo => String.Compare(columnInfo.HeaderTitle, columnName, StringComparison.OrdinalIgnoreCase) == 0);
                }
            }

            return dataColumn;
        }
    }
}

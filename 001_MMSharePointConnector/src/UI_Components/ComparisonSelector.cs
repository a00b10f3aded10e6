/*
 * Wraps a drop-down list of comparison operators for a filter predicate. Initialize stores the
 * data type and operator list, rebuilds the items (an optional 'all' entry, an optional range
 * entry, then one text per comparison) and selects a default. The selection is kept only as
 * display text: reading SelectedComparison or raising SelectionChanged turns the chosen item's
 * text back into a comparison through TextToComparison, so each item text has to map back to its
 * value. Changing AvailableComparisons or the Include flags has no effect until the next
 * Initialize, because only populateOperators reads them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using static O365Comm.Connectors.Predicate;
using SharePointUtilities = MMSharePointConnector.SPUtils;
using MMSharePointConnector.UIUtils;

namespace MMSharePointConnector.UI_Components
{
	public partial class ComparisonSelector : UserControl
	{
		#region members
		/// <summary>
		/// Holds the last requested or last read comparison; the SelectedComparison getter
		/// overwrites it from the combo box on every read.
		/// </summary>
		private Comparisons _selectedComparison;
		private SharePointUtilities.GeneralDataType _predicateDataType;
		private List<Comparisons> _availableComparisons = new List<Comparisons>();
		private bool _includeRangeComparison;
		private bool _includeAllComparison;
		private bool _useAlternateDateComparisonFormat;

		/// <summary>
		/// Resource texts that are added as list items and matched by string equality in
		/// IsAllSelected, IsRangeComparisonSelected and selectRangeComparison.
		/// </summary>
		public readonly string AllDateValue = MMSharePointConnector.Properties.Resources.FilterValue_AnyTime;
		public readonly string RangeComparison = MMSharePointConnector.Properties.Resources.ComparisonChooseRange;
		#endregion

		#region events
		/// <summary>
		/// Receives the comparison decoded from the newly selected item's text, not the stored
		/// field.
		/// </summary>
		public delegate void SelectionChangedEventHandler(object Sender, Comparisons selectedComparison);
		public event SelectionChangedEventHandler SelectionChanged;
		#endregion

		#region constructor
		public ComparisonSelector()
		{
			InitializeComponent();
		}
		#endregion

		#region properties
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Comparisons SelectedComparison
		{
			get {
				// Reads the list instead of returning the field, so a value set while the control
				// was hidden is replaced by whatever item the list currently shows.
				_selectedComparison = getSelectedComparison();
				return _selectedComparison;
			}
			set {
				_selectedComparison = value;
				// While hidden only the field changes and the list keeps its previous item.
				if (this.Visible) {
					selectComparison(_selectedComparison);
				}
			}
		}

		public string SelectedText
		{
			get {
				return getSelectedText();
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public List<Comparisons> AvailableComparisons
		{
			get {
				return _availableComparisons;
			}
			set {
				_availableComparisons = value;
			}
		}

		public bool IncludeAllComparison
		{
			get {
				return _includeAllComparison;
			}
			set {
				_includeAllComparison = value;
			}
		}

		public bool IncludeRangeComparison
		{
			get {
				return _includeRangeComparison;
			}
			set {
				_includeRangeComparison = value;
			}
		}

		public bool IsAllSelected
		{
			get {
				string selectedText = getSelectedText();
				string allText = getAllComparison();

				// For data types other than Date both strings are empty, so this is also true when
				// no item is selected.
				return selectedText == allText;
			}
		}

		public bool IsRangeComparisonSelected
		{
			get {
				return getSelectedText() == this.RangeComparison;
			}
		}

		public bool UseAlternateDateComparisonFormat
		{
			get {
				return _useAlternateDateComparisonFormat;
			}
			set {
				_useAlternateDateComparisonFormat = value;
			}
		}
		#endregion

		#region public methods
		public void Initialize(SharePointUtilities.GeneralDataType dataType)
		{
			this.Initialize(dataType, Comparisons.Unspecified);
		}

		public void Initialize(SharePointUtilities.GeneralDataType dataType, Comparisons defaultSelection)
		{
			// The returned comparisons are copied into a new list that this control then holds.
			List<Comparisons> availableComparisons = new List<Comparisons>(SharePointUtilities.GetComparisons(dataType, false));
			this.Initialize(dataType, availableComparisons, defaultSelection);
		}

		public void Initialize(SharePointUtilities.GeneralDataType dataType, List<Comparisons> availableComparisons, Comparisons defaultSelection)
		{
			// The fields must be set before populateOperators and selectComparison run, because
			// both read them.
			this._availableComparisons = availableComparisons;
			this._selectedComparison = defaultSelection;
			this._predicateDataType = dataType;
			cboOperators.Text = "";
			populateOperators();
			// Selecting an item can change SelectedIndex, so SelectionChanged can fire during
			// initialization.
			selectComparison(this._selectedComparison);
		}

		public void SelectRangeComparison()
		{
			selectRangeComparison();
		}
		#endregion

		#region private methods
		private string getAllComparison()
		{
			// Only Date has an 'all' text; every other type yields an empty string, which still
			// becomes a blank list item when IncludeAllComparison is set.
			string allComparison = string.Empty;
			switch (this._predicateDataType) {

				case SPUtils.GeneralDataType.Date:
					allComparison = this.AllDateValue;
					break;
			}
			return allComparison;
		}

		private void populateOperators()
		{
			cboOperators.Items.Clear();

			string comparisonString = string.Empty;

			// add 'all' comparison
			if (this._includeAllComparison)
				this.addAllComparison();

			// add 'range' comparison
			if (this._includeRangeComparison)
				this.addRangeComparison();

			// add other comparisons
			foreach (Comparisons comp in this._availableComparisons) {
				comparisonString = SharePointUtilities.ComparisonToText(this._predicateDataType, comp);
				cboOperators.Items.Add(comparisonString);
			}

			cboOperators.AutoDropDownWidth();
		}

		private void addAllComparison()
		{
			string allComparison = this.getAllComparison();
			cboOperators.Items.Add(allComparison);
		}

		private void addRangeComparison()
		{
			cboOperators.Items.Add(this.RangeComparison);
		}

		private void selectRangeComparison()
		{
			// set text to range comparison
			this._selectedComparison = Comparisons.Unspecified;
			this.selectComparison(RangeComparison);
		}

		private void selectComparison(Comparisons aComparison)
		{
			string comparisonString = "";
			// Unspecified maps to the 'all' entry only when that entry was added; otherwise it
			// goes through ComparisonToText like any other value.
			if (aComparison == Comparisons.Unspecified && this._includeAllComparison) {
				// use all
				comparisonString = this.getAllComparison();
			}
			else {
				comparisonString = SharePointUtilities.ComparisonToText(this._predicateDataType, aComparison);
			}
			this.selectComparison(comparisonString);
		}

		private void selectComparison(string text)
		{
			cboOperators.SelectedItem = text;
		}

		private Comparisons getSelectedComparison()
		{
			return SharePointUtilities.TextToComparison(getSelectedText());
		}

		private string getSelectedText()
		{
			string comparisonString = "";
			// An empty string stands for no selection, and TextToComparison receives it as is.
			if (cboOperators.SelectedItem != null)
				comparisonString = cboOperators.SelectedItem.ToString();

			return comparisonString;
		}

		private void fireSelectionChanged()
		{
			if (this.SelectionChanged != null) {
				this.SelectionChanged(this, this.getSelectedComparison());
			}
		}
		#endregion

		#region event handlers
		private void cboOperators_SelectedIndexChanged(object sender, EventArgs e)
		{
			this.fireSelectionChanged();
		}

		private void ComparisonSelector_Enter(object sender, EventArgs e)
		{
		}
		#endregion
	}
}

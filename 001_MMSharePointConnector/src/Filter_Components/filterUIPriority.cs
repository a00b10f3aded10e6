/*
 * Lets the user filter on the Priority choice column with four radio buttons: Any, or one of three
 * fixed levels. getSelectedPriority turns the checked button into a stored string, and
 * selectPriorityValue turns that string back into a checked button. The two methods must use
 * identical strings, because addPredicates writes them into the query and loadPredicates reads
 * them back to restore the selection.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using DraraVan.Columns;
using O365Comm.Connectors;
using MMSharepointConnector = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Filter_Components
{
	public partial class filterUIPriority : filterUIBase
	{
		public filterUIPriority() : base() 
		{
			InitializeComponent();
			loadResources();
		}
		#region Overridden Methods

		protected override bool hasFilter()
		{
			// Only Any being checked (or no button checked) yields a blank string, so hasFilter is
			// false then.
			return !Utils.IsBlank(getSelectedPriority());
		}
		/// <summary>
		/// Add restrictions to the spQuery object based on what is selected in
		/// this control
		/// </summary>
		/// <param name="spQuery"></param>
		protected override void addPredicates(Query spQuery)
		{
			Predicate predicateValue = null;
			O365Comm.Columns.BaseColumn theBaseColumn = new O365Comm.Columns.BaseColumn(SPUtils.SPColumnName.Priority.ToString(), "Choice");

			// With Any checked, no predicate is built and the query is left unchanged; otherwise,
			// for example, checking the second button adds Priority EqualTo "(2) Normal".
			if (!rbtnPriAny.Checked)
			{
				Predicate.Comparisons predicateComparisons = Predicate.Comparisons.EqualTo;

				string filterValue = getSelectedPriority();
				if (!Utils.IsBlank(filterValue))
				{
					predicateValue = new Predicate(theBaseColumn, predicateComparisons, filterValue);
				}
			}

			if (predicateValue != null)
			{
				SPUtils.AddPredicate(spQuery, predicateValue);
			}
		}

		protected override bool loadPredicates(List<Predicate> predicates)
		{
			bool rv = true;
			Predicate thePredicate;

			try {
				// Only the first predicate is read; an empty list throws here, is logged, and
				// makes the method return false.
				thePredicate = predicates[0];
				selectPriorityValue(thePredicate.Value);
			}
			catch (Exception anyException)
			{
				Logging.LogException(anyException);
				rv = false;
			}

			return rv;
		}

		protected override void clearFilterUI()
		{
			// Resetting to Any also makes hasFilter return false until another button is checked.
			rbtnPriAny.Checked = true;
			return;
		}
		#endregion

		private void loadResources()
		{
			rbtnPriAny.Text =  MMSharepointConnector.Filter_Priority_Any;
			grpPriority.Text = MMSharepointConnector.FilterPriority_Title;
		}

		private string getSelectedPriority()
		{
			string priorityValue = "";
			if (rbtnPri1.Checked)
			{
				priorityValue = "(1) High";
			}
			else if (rbtnPri2.Checked)
			{
				priorityValue = "(2) Normal";
			}
			else if (rbtnPri3.Checked)
			{
				priorityValue = "(3) Low";
			}
			else
			{
				priorityValue = "";
			}
			return priorityValue;
		}

		private void selectPriorityValue(string priorityValue)
		{
			if (priorityValue == "(1) High")
			{
				rbtnPri1.Checked = true;
			}
			else if (priorityValue == "(2) Normal")
			{
				rbtnPri2.Checked = true;
			}
			else if (priorityValue == "(3) Low")
			{
				rbtnPri3.Checked = true;
			}
			else
			{
				// Any value that matches none of the three strings, including null, falls back to
				// Any.
				rbtnPriAny.Checked = true;
			}
			return;
		}

		private void grpPriority_Enter(object sender, EventArgs e)
		{

		}
	}
}

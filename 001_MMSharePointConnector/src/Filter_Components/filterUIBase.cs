using System.Collections.Generic;
using System.Windows.Forms;

using O365Comm.Connectors;

namespace MMSharePointConnector.Filter_Components
{
	/// <summary>
	/// The base of the filter controls: each shows the filter on one SharePoint field, adds its
	/// restrictions to a query and loads them back from one. The defaults are those of a control
	/// that filters nothing.
	/// </summary>
	public class filterUIBase : UserControl
	{
		/// <summary>
		/// The field the control filters on; Author unless a control sets another.
		/// </summary>
		protected SPUtils.SPColumnName _sharePointField;

		/// <summary>
		/// Brings the control back to showing no filter.
		/// </summary>
		public virtual void InitializeUI()
		{
			clearFilterUI();
		}

		protected virtual bool hasFilter()
		{
			return false;
		}

		protected virtual void addPredicates(Query spQuery)
		{
		}

		protected virtual bool loadKeywords(Query spQuery)
		{
			return true;
		}

		protected virtual bool loadPredicates(List<Predicate> predicates)
		{
			return true;
		}

		protected virtual void clearFilterUI()
		{
		}
	}
}

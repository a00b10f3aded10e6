using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using MMSharePointConnector.Commands;

using DraraVan.Connectors;
using Query = O365Comm.Connectors.Query;
using Predicate = O365Comm.Connectors.Predicate;
using MMSharepointConnector = MMSharePointConnector.Properties.Resources;

namespace MMSharePointConnector.Filter_Components
{
	public partial class filterUIUserSimple : filterUIBase
	{
		private SPMembersRetriever _spMembersRetriever = null;
		private List<string> _siteURlsBeingProcessed = null;
		private bool _listRefreshRequired = false;

		// remember these sites so that when going back we can tell if we need to reload the list
		private List<string> _siteURls = new List<string>();

		/// <summary>
		/// The person combo starts with only the Anyone and Me entries. Site members are appended
		/// later, one site at a time, by the retriever callback.
		/// </summary>
		public filterUIUserSimple()
		{
			InitializeComponent();
			populateUserList(SPUtils.GetMeDisplay(base._sharePointField));
		}

		/// <summary>
		/// List&lt;string&gt;.Equals compares references, so any new list instance sets the refresh
		/// flag even when the URLs are the same. Assigning null throws.
		/// </summary>
		public List<string> SiteUrls
		{
			get { return _siteURls; }
			set
			{
				// if the list of sites differs, then refresh
				if (!value.Equals(_siteURls))
				{
					_listRefreshRequired = true;
				}
				_siteURls = value;
			}
		}

		#region Overridden Methods
		/// <summary>
		/// The filter is empty when the text is blank or reads Anyone.
		/// </summary>
		protected override bool hasFilter()
		{
			// we have a filter only if the value has been spec'ed
			//  AND the spec'ed value isn't Anyone

			if (cboUser.Text == MMSharepointConnector.FilterValue_Anyone) {
				return false;
			}
			return !Utils.IsBlank(cboUser.Text);
		}

		/// <summary>
		/// Add restrictions to the spQuery object based on what is selected in
		/// this control
		/// </summary>
		/// <param name="spQuery"></param>
		protected override void addPredicates(Query spQuery)
		{
			string filterValue = cboUser.Text;

			// only add a filter if Person is specified
			if (filterValue != MMSharepointConnector.FilterValue_Anyone)
			{
				// The comparison uses the combo's visible text, such as a display name, not a
				// member id.
				Predicate newPredicate = new Predicate(SPUtils.GetBaseColumn(base._sharePointField), Predicate.Comparisons.EqualTo, filterValue);
				SPUtils.AddPredicate(spQuery, newPredicate);
			}
		}

		/// <summary>
		/// Only the first predicate is read. An empty list throws, which is logged and shown to the
		/// user, and false is returned.
		/// </summary>
		protected override bool loadPredicates(List<Predicate> predicates)
		{
			Predicate thePredicate;
			bool rv = true;

			try {
				thePredicate = predicates[0];
				cboUser.Text = thePredicate.Value;
			}
			catch (Exception anyException)
			{
				Logging.LogException(anyException);
				// add our friendly message here
				UIMessaging.ShowErrorMsg(Utils.StringFormat(MMSharepointConnector.ErrMsg_UnableToLoadFilter, base._sharePointField.ToString()));
				rv = false;
			}

			return rv;
		}

		protected override void clearFilterUI()
		{
			cboUser.Text = MMSharepointConnector.FilterValue_Anyone;
			return;
		}

		#endregion


		#region Methods

		/// <summary>
		/// Clearing first means a second call drops any members already appended.
		/// </summary>
		private void populateUserList(string selection)
		{
			try
			{
				cboUser.Items.Clear();
				cboUser.Items.Add(SPUtils.GetAnyoneDisplay(base._sharePointField));
				cboUser.Items.Add(SPUtils.GetMeDisplay(base._sharePointField));
			}

			catch (Exception anyException)
			{
				Logging.LogException(anyException, "Error loading user list.");
				Application.UseWaitCursor = false;
			}
		}

		/// <summary>
		/// Only one retriever is active at a time. If it fails to start, the wait cursor is
		/// released and the chain of remaining sites stops.
		/// </summary>
		private void getSiteMembers(string siteUrl)
		{
			bool okay = true;
			try
			{
				_spMembersRetriever = new SPMembersRetriever(siteUrl);
				_spMembersRetriever.ExecutionFinished += new ExecutionFinishedEventHandler(_spMembersRetriever_ExecutionFinished);
				okay = _spMembersRetriever.Execute();
			}
			catch (Exception anyException)
			{
				Logging.LogException(anyException);
				okay = false;
			}

			if (!okay)
			{
				Application.UseWaitCursor = false;
				disposeMembersRetriever();
			}
		}

		/// <summary>
		/// Sites are queried one after another. Each finish removes its URL and starts the next.
		/// The wait cursor is released only when the list is empty or on error.
		/// </summary>
		private void _spMembersRetriever_ExecutionFinished(object Sender)
		{
			try
			{
				// This removal must happen before the next query starts; otherwise the first entry
				// would be queried again.
				_siteURlsBeingProcessed.Remove(_spMembersRetriever.SiteUrl);

				if (_spMembersRetriever.Success)
				{
					foreach (Member spMember in _spMembersRetriever.Members)
					{
						addMemberToList(spMember);
					}
				}

				// do we have more sites to query; if so - call getSiteMembers. 
				// if not, release the member retriever and release the waitcursor
				if (_siteURlsBeingProcessed.Count > 0)
				{
					getSiteMembers(_siteURlsBeingProcessed[0]);
				}
				else
				{
					Application.UseWaitCursor = false;
					disposeMembersRetriever();
				}
			}
			catch (Exception anyException)
			{
				Logging.LogException(anyException);
				Application.UseWaitCursor = false;
				disposeMembersRetriever();
			}
		}

		private void disposeMembersRetriever()
		{
			if (_spMembersRetriever != null)
			{
				_spMembersRetriever.Dispose();
				_spMembersRetriever = null;
			}
		}
		private void addMemberToList(Member spMember)
		{
			cboUser.Items.Add(spMember.DisplayName);
		}

		#endregion

		private void cboUser_DropDown(object sender, EventArgs e)
		{
		}

		private void cboUser_SelectedIndexChanged(object sender, EventArgs e)
		{
		}
	}
}

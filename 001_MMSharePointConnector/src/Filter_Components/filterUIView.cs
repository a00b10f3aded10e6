using System;
using System.Collections.Generic;
using System.Windows.Forms;

using O365Comm.Connectors;

namespace MMSharePointConnector.Filter_Components
{
	public partial class filterUIView : filterUIBase
	{
        /// <summary>
        /// Always reports a filter, whatever is selected.
        /// </summary>
        protected override bool hasFilter()
        {
            return true;
        }

		public filterUIView() : base()
		{
			InitializeComponent();
        }

        public override void InitializeUI()
        {
            // Base initialization runs before the entry is added. Each call appends another "All
            // Tasks" item, since the list is never cleared.
            InitializeUI(null);
            viewNames.Items.Add("All Tasks");
        }

        /// <summary>
        /// Adds an overload to initialize just this class with a smaller set
        /// of available comparisons.  This is only used for the MyTasks filter; created
        /// now only so we can present a version with only the supported comparisons it has.
        /// See UC_FilterUI implementation of this method for further comments.
        /// </summary>
        /// <param name="availableComparisonsOverride"></param>
        public void InitializeUI(List<Predicate.Comparisons> availableComparisonsOverride)
        {
            base.InitializeUI();
        }




        #region Methods
        private void Load()
        {
        }
		#endregion

    }
}

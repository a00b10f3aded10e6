/*
 * Builds the My Tasks wizard from site selection, a tasks filter and a review stage, each paired
 * with its UI stage. It matches the documents wizard, except that it uses a tasks filter UI with
 * IncludeAssignedTo switched on and flags its later stages with Stage0 only. initializeData sets
 * the predefined grouping to None, which drops parent-object grouping.
 */
using System.Windows.Forms;

using DraraVan.Connectors;
using MMSharePointConnector.Wizards.Stages;
using MMSharePointConnector.Data;

namespace MMSharePointConnector.Wizards.StageManagers
{
	public class StageManagerMyTasks : BaseSyncDefStageManager
	{
		private StageSelectMultipleSites _stageSelectMultipleSites = null;
		private StageDefineFilter _stageDefineFilter = null;
		private StageReviewAll _stageReviewAll = null;

		private StageUISelectOrCreateSites _stageUISelectSites = null;
		private StageUITasksFilter _stageUIDefineFilter = null;
		private StageUIReviewAll _stageUIReviewAll = null;

		private SimpleTextBuilder summaryBuilder = new SimpleTextBuilder();

		public StageManagerMyTasks() : base() { }

		protected override void initializeStages(SyncDefinition mapPartDefinition)
		{
			// createStages is defined below but must run first, so that the fields handed to
			// addStage are no longer null.
			createStages(mapPartDefinition);

			base.addStage(this._stageSelectMultipleSites, this._stageUISelectSites, BaseWizardStage.StageFlags.None);
			// Both later stages carry only Stage0, whereas the documents wizard also sets Stage1
			// on them.
			base.addStage(this._stageDefineFilter, this._stageUIDefineFilter, BaseWizardStage.StageFlags.Stage0);
			base.addStage(this._stageReviewAll, this._stageUIReviewAll, BaseWizardStage.StageFlags.Stage0);
		}

		private void createStages(SyncDefinition mapPartDefinition)
		{
			// Create the Stages
			this._stageSelectMultipleSites = new StageSelectMultipleSites();
			this._stageUISelectSites = new StageUISelectOrCreateSites(this._stageSelectMultipleSites);

			this._stageDefineFilter = new StageDefineFilter();
			this._stageUIDefineFilter = new StageUITasksFilter(this._stageDefineFilter);
			// Set right after construction, before initializeStages adds this UI stage to the
			// wizard.
			this._stageUIDefineFilter.IncludeAssignedTo = true;

			this._stageReviewAll = new StageReviewAll();
			this._stageUIReviewAll = new StageUIReviewAll(this._stageReviewAll);
		}

		protected override void initializeData()
		{
			// set client state to display only data, ignoring all parent object grouping
			this._syncDefinition.PreDefinedGrouping = GroupingManager.PreDefinedGroupingSet.None;
		}
	}
}

/*
 * Builds the documents wizard from three stages: site selection, a document filter and a review of
 * everything chosen. Each logic stage is paired with the UI stage constructed around it.
 * initializeData sets the predefined grouping to None, so only the data is shown without
 * parent-object grouping.
 */
using System.Windows.Forms;

using DraraVan.Connectors;
using MMSharePointConnector.Wizards.Stages;
using MMSharePointConnector.Data;

namespace MMSharePointConnector.Wizards.StageManagers
{
	public class StageManagerDocuments : BaseSyncDefStageManager
	{
		private StageSelectMultipleSites _stageSelectMultipleSites = null;
		private StageDefineFilter _stageDefineFilter = null;
		private StageReviewAll _stageReviewAll = null;

		private StageUISelectOrCreateSites _stageUISelectSites = null;
		private StageUIDocFilter _stageUIDefineDocFilter = null;
		private StageUIReviewAll _stageUIReviewAll = null;

		private SimpleTextBuilder summaryBuilder = new SimpleTextBuilder();

		public StageManagerDocuments() : base() { }

		private void createStages(SyncDefinition mapPartDefinition)
		{
			// Create the Stages
			this._stageSelectMultipleSites = new StageSelectMultipleSites();
			this._stageUISelectSites = new StageUISelectOrCreateSites(this._stageSelectMultipleSites);

			this._stageDefineFilter = new StageDefineFilter();
			this._stageUIDefineDocFilter = new StageUIDocFilter(this._stageDefineFilter);

			this._stageReviewAll = new StageReviewAll();
			this._stageUIReviewAll = new StageUIReviewAll(this._stageReviewAll);
		}

		protected override void initializeStages(SyncDefinition mapPartDefinition)
		{
			// The stage fields must be filled here first, because the addStage calls below pass
			// them in and would otherwise pass nulls.
			createStages(mapPartDefinition);

			base.addStage(this._stageSelectMultipleSites, this._stageUISelectSites, BaseWizardStage.StageFlags.None);
			// The filter and review stages both carry Stage0 and Stage1, while the first stage
			// carries no flags.
			base.addStage(this._stageDefineFilter, this._stageUIDefineDocFilter, BaseWizardStage.StageFlags.Stage0 | BaseWizardStage.StageFlags.Stage1);
			base.addStage(this._stageReviewAll, this._stageUIReviewAll, BaseWizardStage.StageFlags.Stage0 | BaseWizardStage.StageFlags.Stage1);
		}

		protected override void initializeData()
		{
			// set client state to display only data, ignoring all parent object grouping
			this._syncDefinition.PreDefinedGrouping = GroupingManager.PreDefinedGroupingSet.None;
		}
	}
}

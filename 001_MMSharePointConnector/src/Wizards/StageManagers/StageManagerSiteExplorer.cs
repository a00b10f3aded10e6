/*
 * Builds the site explorer wizard from site selection, object-type selection and review stages,
 * each paired with its UI stage. Unlike the documents and tasks wizards, it has no filter stage.
 * Its initializeData includes sub-sites and applies the ServerSiteTypeList grouping.
 */
using System.Windows.Forms;
using MMSharePointConnector.Data;

using DraraVan.Connectors;
using MMSharePointConnector.Wizards.Stages;

namespace MMSharePointConnector.Wizards.StageManagers
{
	public class StageManagerSiteExplorer : BaseSyncDefStageManager
	{
		private StageSelectObjectTypes _stageSelectObjectTypes = null;
		private StageSelectMultipleSites _stageSelectMultipleSites = null;
		private StageReviewAll _stageReviewAll = null;

		private StageUISelectOrCreateSites _stageUISelectSites = null;
		private StageUISelectObjectTypes _stageUISelectObjectTypes = null;
		private StageUIReviewAll _stageUIReviewAll = null;

		private SimpleTextBuilder summaryBuilder = new SimpleTextBuilder();

		public StageManagerSiteExplorer() : base() { }

		private void createStages(SyncDefinition mapPartDefinition)
		{
			// Create the Stages
			this._stageSelectMultipleSites = new StageSelectMultipleSites();
			this._stageUISelectSites = new StageUISelectOrCreateSites(this._stageSelectMultipleSites);

			this._stageSelectObjectTypes = new StageSelectObjectTypes();
			this._stageUISelectObjectTypes = new StageUISelectObjectTypes(this._stageSelectObjectTypes);

			this._stageReviewAll = new StageReviewAll();
			this._stageUIReviewAll = new StageUIReviewAll(this._stageReviewAll);
		}

		protected override void initializeStages(SyncDefinition mapPartDefinition)
		{
			// This must come before the addStage calls, since they pass in the fields it assigns.
			createStages(mapPartDefinition);

			base.addStage(this._stageSelectMultipleSites, this._stageUISelectSites, BaseWizardStage.StageFlags.None);
			// The object-types stage carries only Stage0, while the review stage carries both
			// Stage0 and Stage1.
			base.addStage(this._stageSelectObjectTypes, this._stageUISelectObjectTypes, BaseWizardStage.StageFlags.Stage0);
			base.addStage(this._stageReviewAll, this._stageUIReviewAll, BaseWizardStage.StageFlags.Stage0 | BaseWizardStage.StageFlags.Stage1);
		}

		protected override void initializeData()
		{
			// The other two stage managers leave sub-sites alone and use the None grouping; this
			// one turns sub-sites on and groups by ServerSiteTypeList.
			this._syncDefinition.IncludeSubSites = true;
			this._syncDefinition.PreDefinedGrouping = GroupingManager.PreDefinedGroupingSet.ServerSiteTypeList;
		}
	}
}

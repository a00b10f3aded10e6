using System;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
	internal partial class TopicVariation
	{
		public static bool SetVariation(Topic aTopic, MMUtils.SPMapPartVariation variation, string variationText)
		{
			return SetVariation(aTopic, variation, variationText, true, false);
		}

		/// <summary>
		/// Shows the variation on the business topic, in its own undoable map transaction when
		/// useTransaction (else in the caller's). Topics left in another variation than Normal are
		/// remembered, so RevertVariations can put them back. False only when an exception is thrown.
		/// </summary>
		public static bool SetVariation(Topic aTopic, MMUtils.SPMapPartVariation variation, string variationText,
			bool useTransaction, bool force)
		{
			bool result = true;
			try
			{
				if (aTopic == null)
					return result;

				string topicGuid = aTopic.Guid;
				if (useTransaction)
				{
					result = TransactionManager.Instance.PerformTransaction(MMUtils.GetMapIdentifierFromTopic(aTopic), document =>
					{
						using (var topic = ComUtilities.CreateComObjectWrapper(MMUtils.FindTopicByGuid(document, topicGuid)))
						{
							if (topic.IsValid)
								setTopicVariation(topic.Item, variation, variationText, force);
						}
					}, Properties.Resources.UndoCaption_UpdateTopicVariation, true).Success;
				}
				else
				{
					setTopicVariation(aTopic, variation, variationText, force);
				}

				if (variation == MMUtils.SPMapPartVariation.Normal || variation == MMUtils.SPMapPartVariation.None)
					sTopicVariationsChanged.Remove(topicGuid);
				else
					sTopicVariationsChanged.Add(topicGuid);
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, "Error setting topic variation");
				result = false;
			}
			return result;
		}
	}
}

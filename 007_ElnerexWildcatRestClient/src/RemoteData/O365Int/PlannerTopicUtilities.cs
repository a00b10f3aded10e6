/*
 * Builds and parses composite topic and field ids through BaseTopicUtilities. Each Build method
 * has a TryParse partner that accepts an id only when it splits into exactly as many parts as were
 * joined: one for a query or field id, two for a task topic or check-item field, and three for a
 * check item. On a count mismatch every out value is set to empty and false is returned. Group ids
 * are built here but never parsed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int {
    internal static class PlannerTopicUtilities {
        internal static string BuildQueryTopicId(string queryId) =>
            BaseTopicUtilities.BuildComplexId(queryId);

        /// <summary>
        /// Query ids and field ids both have one part, so this method and TryParseFieldId accept
        /// the same strings; only the caller's context tells them apart.
        /// </summary>
        internal static bool TryParseQueryTopicId(string id, out string queryId) {
            IEnumerable<string> parts = BaseTopicUtilities.ParseComplexId(id);
            bool isRight = parts.Count() == 1;
            queryId = isRight ? parts.First() : string.Empty;

            return isRight;
        }

        internal static string BuildTaskTopicId(string planId, string taskId) =>
            BaseTopicUtilities.BuildComplexId(planId, taskId);

        /// <summary>
        /// Task topic ids and check-item field ids both have two parts, so either parser accepts
        /// the other's ids.
        /// </summary>
        internal static bool TryParseTaskTopicId(string id, out string planId, out string taskId) {
            IEnumerable<string> parts = BaseTopicUtilities.ParseComplexId(id);
            bool isRight = parts.Count() == 2;
            planId = isRight ? parts.First() : string.Empty;
            taskId = isRight ? parts.Skip(1).First() : string.Empty;

            return isRight;
        }

        internal static string BuildCheckItemTopicId(string planId, string taskId, string checkItemId) =>
            BaseTopicUtilities.BuildComplexId(planId, taskId, checkItemId);

        internal static bool TryParseCheckItemTopicId(string id, out string planId, out string taskId, out string checkItemId) {
            IEnumerable<string> parts = BaseTopicUtilities.ParseComplexId(id);
            bool isRight = parts.Count() == 3;
            planId = isRight ? parts.First() : string.Empty;
            taskId = isRight ? parts.Skip(1).First() : string.Empty;
            checkItemId = isRight ? parts.Skip(2).First() : string.Empty;

            return isRight;
        }

        internal static string BuildFieldId(string fieldId) =>
            BaseTopicUtilities.BuildComplexId(fieldId);

        internal static bool TryParseFieldId(string id, out string fieldId) {
            IEnumerable<string> parts = BaseTopicUtilities.ParseComplexId(id);
            bool isRight = parts.Count() == 1;
            fieldId = isRight ? parts.First() : string.Empty;

            return isRight;
        }

        internal static string BuildCheckItemFieldId(string fieldId, string checkItemId) =>
            BaseTopicUtilities.BuildComplexId(fieldId, checkItemId);

        internal static bool TryParseCheckItemFieldId(string id, out string fieldId, out string checkItemId) {
            IEnumerable<string> parts = BaseTopicUtilities.ParseComplexId(id);
            bool isRight = parts.Count() == 2;
            fieldId = isRight ? parts.First() : string.Empty;
            checkItemId = isRight ? parts.Skip(1).First() : string.Empty;

            return isRight;
        }

        /// <summary>
        /// The group name is reduced to the hexadecimal form of its string hash, so groupName must
        /// be non-null. Two names with equal hashes produce the same id, and string hashes are not
        /// guaranteed to stay the same across processes.
        /// </summary>
        internal static string BuildGroupTopicId(string groupByFieldId, string groupName) =>
            BaseTopicUtilities.BuildComplexId(
                "planner-group",
                groupByFieldId,
                groupName.GetHashCode().ToString("X"));
    }
}

/*
 * Looks up a field id's default caption in the Planner name table, and tries the shared
 * remote-data table only when that first lookup fails.
 */
using Elnerex.RemoteData;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int {
    internal class PlannerFieldUtilities {
        internal static string GetFieldName(string fieldId) {
            string caption = string.Empty;
            bool found = PlannerConstants.FieldDefaultNames.TryGetValue(fieldId, out caption) ||
                RemoteDataConstants.FieldDefaultNames.TryGetValue(fieldId, out caption);
            return caption;
        }

    }
}

/*
 * Resolves a field's display name from the to-do field table, consulting the shared remote-data
 * table only when the first lookup misses.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal class TodoFieldUtilities
    {
        internal static string GetFieldName(string fieldId)
        {
            string label = string.Empty;
            _ = TodoConstants.FieldDefaultNames.TryGetValue(fieldId, out label) ||
                RemoteDataConstants.FieldDefaultNames.TryGetValue(fieldId, out label);

            return label;
        }
    }
}

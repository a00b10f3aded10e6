namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// A relationship or task dependency to add to a map, and what the map answers after adding
    /// it: every value can be set, Id included.
    /// </summary>
    public class RelationshipInfo
    {
        public string Id { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public string Object1Id { get; set; } = string.Empty;
        public string Object2Id { get; set; } = string.Empty;
    }
}

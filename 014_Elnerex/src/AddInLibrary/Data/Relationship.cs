namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// Relationships define that two topics (specified by Object1Id and Object2Id) are connected to each other.
    /// </summary>
    public class Relationship
    {
        /// <summary>
        /// Relationship Id cannot be changed after initial creation.
        /// </summary>
        public string Id { get; } = string.Empty;

        public string Name { get; set; } = string.Empty;

        /// <summary>
        /// First topic (object) involved in a relationship.
        /// </summary>
        public string Object1Id { get; set; } = string.Empty;
        /// <summary>
        /// Second topic (object) involved in a relationship.
        /// </summary>
        public string Object2Id { get; set; } = string.Empty;


        /// <summary>
        /// Name or text for the first topic (Object1Id).
        /// </summary>
        public string Object1Text { get; set; } = string.Empty;

        /// <summary>
        /// Name or text for the second topic (Object2Id).
        /// </summary>
        public string Object2Text { get; set; } = string.Empty;

        /// <summary>
        /// The constructor is the only place Id is set, since the property has no setter. The id
        /// passed in is stored as given; a null argument replaces the empty-string default.
        /// </summary>
        public Relationship(string id) => Id = id;


        /// <summary>
        /// Each end's attachment is set separately: Connection1Type belongs to Object1Id and
        /// Connection2Type to Object2Id. Both start at the enum's default value until assigned.
        /// </summary>
        public RelationshipConnectionType Connection1Type { get; set; }
        public RelationshipConnectionType Connection2Type { get; set; }

    }
}

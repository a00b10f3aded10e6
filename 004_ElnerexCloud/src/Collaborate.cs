/*
 * Models the users and teams a capture can be shared with, as read from the capture-share and
 * capture-team replies. Both kinds get name, status and request key from CollaborateItem. Each
 * overrides Id and GetFieldIdName, so its identifier is read from, and sent under, user_id or
 * team_id instead of id. ContentFactory uses that name when a capture is sent to a recipient.
 */
using Newtonsoft.Json;

namespace Elnerex.Cloud
{
    public abstract class CollaborateItem : Entity
    {
        #region Properties

        [JsonProperty(PropertyName = Constants.FieldName)]
        public string Name { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldStatus)]
        public string Status { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldRequestKey)]
        public string RequestKey { get; protected set; }

        /// <summary>
        /// Computed and not serialized. Because == is an ordinal, case-sensitive comparison, only
        /// the exact string accepted gives true; any other or missing status gives false.
        /// </summary>
        [JsonIgnore]
        public bool Accepted { get { return Status == Constants.ValueAccepted; } }
        #endregion Properties
    }
    public class CollaborateUser : CollaborateItem
    {
        #region Properties

        [JsonProperty(PropertyName = Constants.FieldUserId)]
        public override string Id { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldEmail)]
        public string Email { get; protected set; }

        #endregion Properties
        #region Methods

        internal override string GetFieldIdName()
        {
            return Constants.FieldUserId;
        }

        #endregion Methods
    }
    public class CollaborateTeam : CollaborateItem
    {
        #region Properties

        [JsonProperty(PropertyName = Constants.FieldTeamId)]
        public override string Id { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldOwnerUserId)]
        public string OwnerId { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldOwnerName)]
        public string OwnerName { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldOwnerEmail)]
        public string OwnerEmail { get; protected set; }

        #endregion Properties
        #region Methods

        internal override string GetFieldIdName()
        {
            return Constants.FieldTeamId;
        }

        #endregion Methods
    }
}

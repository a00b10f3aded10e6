/*
 * Base of every model. It maps Id to the id key, and subclasses may override both the property and
 * GetFieldIdName.
 */
using Newtonsoft.Json;

namespace Elnerex.Cloud
{
    public abstract class Entity
    {
        [JsonProperty(PropertyName = Constants.FieldId)]
        public virtual string Id { get; protected set; }

        internal virtual string GetFieldIdName()
        {
            return Constants.FieldId;
        }
    }
}

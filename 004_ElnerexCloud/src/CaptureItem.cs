/*
 * Holds one captured item on its way to and from the capture endpoint. The constructor fills the
 * outgoing fields, and Json.NET fills them again, together with the server-set id and creation
 * time, when a reply is read back. The setters are protected, so code outside the class sets
 * values only through the constructor.
 */
using Newtonsoft.Json;
using System;

namespace Elnerex.Cloud
{
    public class CaptureItem : Entity
    {
        #region Properties

        [JsonProperty(PropertyName = Constants.FieldType)]
        public string Type { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldSource)]
        public string Source { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldText)]
        public string Text { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldNote)]
        public string Note { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldLink)]
        public string Link { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldAttachment)]
        public string Attachment { get; protected set; }
        /// <summary>
        /// The constructor never sets this value, so only deserialization fills it.
        /// Required.AllowNull means the key must be present in incoming JSON, but its value may be
        /// null.
        /// </summary>
        [JsonProperty(Constants.FieldCreated, Required = Required.AllowNull)]
        public DateTime? Created { get; protected set; }

        #endregion Properties
        #region Ctor
        public CaptureItem(string type, string source, string text, string note, string link, string attachment)
        {
            Type = type;

            Source = source;

            Text = text;

            Note = note;

            Link = link;

            Attachment = attachment;
        }
        #endregion Ctor
    }
}

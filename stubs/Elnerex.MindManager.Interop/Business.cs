// Stand-in for the host's business topics (topics bound to an add-in's business type).
namespace Elnerex.MindManager.Interop
{
    public class BusinessTopic
    {
        private readonly Topic _topic;
        private string _businessTypeUri;
        internal BusinessTopic(Topic topic, string businessTypeUri) { _topic = topic; _businessTypeUri = businessTypeUri; }

        /// <summary>Setting a registered business type makes the topic one of its topics (BusinessTopicAdded).</summary>
        public string BusinessTypeUri
        {
            get { return _businessTypeUri; }
            set
            {
                bool added = value != _businessTypeUri;
                _businessTypeUri = value ?? string.Empty;
                BusinessType type = added ? _topic.Document?.Application?.BusinessTypeRegistry.Find(value) : null;
                type?.RaiseBusinessTopicAdded(_topic.Document, _topic);
            }
        }
        public string BusinessTypeVariationUri { get; set; } = string.Empty;
        public string AlternativeIconUri { get; set; } = string.Empty;
        public string AlternativeVariationIconUri { get; set; } = string.Empty;
        public bool IsValid { get { return _topic.IsValid; } }

        /// <summary>A map being opened gives the topic back its business type and variation (no event).</summary>
        internal void Load(string businessTypeUri, string variationUri)
        {
            _businessTypeUri = businessTypeUri;
            BusinessTypeVariationUri = variationUri;
        }

        /// <summary>Turns the topic back into a regular one.</summary>
        public void ConvertToRegular()
        {
            _businessTypeUri = string.Empty;
            BusinessTypeVariationUri = string.Empty;
        }
    }
}

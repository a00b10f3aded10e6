// Stand-in for the host's business topics (topics bound to an add-in's business type).
namespace Elnerex.MindManager.Interop
{
    public class BusinessTopic
    {
        private readonly Topic _topic;
        internal BusinessTopic(Topic topic, string businessTypeUri) { _topic = topic; BusinessTypeUri = businessTypeUri; }
        public string BusinessTypeUri { get; set; }
        public string BusinessTypeVariationUri { get; set; } = string.Empty;
        public string AlternativeIconUri { get; set; } = string.Empty;
        public string AlternativeVariationIconUri { get; set; } = string.Empty;
        public bool IsValid { get { return _topic.BusinessTopic == this; } }

        /// <summary>Turns the topic back into a regular one.</summary>
        public void ConvertToRegular() { _topic.BusinessTopic = null; }
    }
}

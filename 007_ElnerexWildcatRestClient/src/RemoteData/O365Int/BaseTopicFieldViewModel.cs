/*
 * Wraps one topic field value for display and takes its name from the host, so the name is empty
 * until a host is set. Initialize stores the value directly without a notification, while later
 * assignments through TopicField raise notifications for both TopicField and TopicFieldName.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class BaseTopicFieldViewModel<TClient, TQuery> :
        Elnerex.UI.WPF.ViewModels.ObservableModel
        where TClient : class
        where TQuery : BaseItem, IBaseQuery
    {
        private IBaseTopicFieldViewModelHost<TClient, TQuery> m_host;
        /// <summary>
        /// ChildTopic until Initialize overwrites it with the given value.
        /// </summary>
        private Elnerex.RemoteData.TopicField m_topicField = Elnerex.RemoteData.TopicField.ChildTopic;

        internal virtual void Initialize(
            IBaseTopicFieldViewModelHost<TClient, TQuery> host,
            Elnerex.RemoteData.TopicField topicField)
        {
            Host = host;
            m_topicField = topicField;
        }

        public Elnerex.RemoteData.TopicField TopicField
        {
            get => m_topicField;
            set
            {
                if (m_topicField != value)
                {
                    m_topicField = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public string TopicFieldName
        {
            get => GetTopicFieldName();
        }

        internal IBaseTopicFieldViewModelHost<TClient, TQuery> Host
        {
            get => m_host;
            private set
            {
                if (m_host != value)
                {
                    m_host = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public override void NotifyPropertyChanged
        (
            [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null
        )
        {
            base.NotifyPropertyChanged(propertyName);

            switch (propertyName)
            {
                case nameof(TopicField):
                    NotifyPropertyChanged(nameof(TopicFieldName));
                    return;
            }
        }

        private protected virtual string GetTopicFieldName()
        {
            // Returns an empty string rather than null when no host is set, so callers always get
            // a string.
            return Host?.GetTopicFieldName(TopicField) ?? string.Empty;
        }
    }
}

using System.Linq;
using System.Runtime.Serialization;
using Elnerex.IO;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Represents the options of a Jira query that pulls issues into a map.
    /// </summary>
    [DataContract]
    public class JiraQueryOptions : ObservableModel
    {
        #region Constants

        #endregion

        #region Constructors

        #endregion

        #region Private Fields

        private JiraQueryListStyle m_listStyle;
        /// <summary>
        /// IssuesCount is the only option with an explicit non-default initial value; the other
        /// enum options start at their enum's zero value, so a fresh or Empty instance carries
        /// Property here and zero for the rest.
        /// </summary>
        private JiraQueryIssuesCount m_issuesCount = JiraQueryIssuesCount.Property;
        private JiraQueryLinkStyle m_linkIssuesStyle;
        private JiraQueryResources m_resources;
        /// <summary>
        /// The three id strings start empty rather than null, so bindings and comparisons see an
        /// empty string on a new instance. Deserialization or a setter can still leave them null,
        /// since the setters do not reject null.
        /// </summary>
        private string m_groupByFieldId = string.Empty;
        private string m_resourceTeamId = string.Empty;
        private string m_resourceGroupId = string.Empty;

        #endregion

        #region Public Properties
        /// <summary>
        /// Gets a default instance of this type.
        /// </summary>
        [IgnoreDataMember]
        public static JiraQueryOptions Empty
        {
            get
            {
                // A new instance is built on every read, so callers can modify the result freely
                // without affecting any other holder of Empty.
                return new JiraQueryOptions();
            }
        }

        /// <summary>
        /// Gets or sets the way the list is populated (one top-level task per issue, with the nested sub-tasks, or vice-versa).
        /// </summary>
        [DataMember(Name = "listStyle")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<JiraQueryListStyle>))]
        public JiraQueryListStyle ListStyle
        {
            get { return m_listStyle; }
            set
            {
                // Raising the change notice only when the value actually differs keeps bindings
                // from re-running on repeated writes of the same value, such as during restore
                // from saved settings.
                if (m_listStyle != value)
                {
                    m_listStyle = value;
                    // The notified name must match the property name exactly or bound views will
                    // not refresh; renaming the property requires updating this string too.
                    NotifyPropertyChanged("ListStyle");
                }
            }
        }

        /// <summary>
        /// Gets or sets the quantity of issues to pull from a query.
        /// </summary>
        [DataMember(Name = "issuesCount")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<JiraQueryIssuesCount>))]
        public JiraQueryIssuesCount IssuesCount
        {
            get { return m_issuesCount; }
            set
            {
                if (m_issuesCount != value)
                {
                    m_issuesCount = value;
                    NotifyPropertyChanged("IssuesCount");
                }
            }
        }

        /// <summary>
        /// Gets or sets the issue link style.
        /// </summary>
        [DataMember(Name = "linkedIssueStyle")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<JiraQueryLinkStyle>))]
        public JiraQueryLinkStyle LinkedIssueStyle
        {
            get { return m_linkIssuesStyle; }
            set
            {
                if (m_linkIssuesStyle != value)
                {
                    m_linkIssuesStyle = value;
                    NotifyPropertyChanged("LinkedIssueStyle");
                }
            }
        }

        /// <summary>
        /// Gets or sets the resource assignment to use for the query.
        /// </summary>
        [DataMember(Name = "resources")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<JiraQueryResources>))]
        public JiraQueryResources Resources
        {
            get { return m_resources; }
            set
            {
                if (m_resources != value)
                {
                    m_resources = value;
                    NotifyPropertyChanged("Resources");
                }
            }
        }

        /// <summary>
        /// Gets or sets an optional resource team id to use for resource filtering.
        /// </summary>
        [DataMember(Name = "resourceTeamId")]
        public string ResourceTeamId
        {
            get { return m_resourceTeamId; }
            set
            {
                // String comparison here is ordinal and case-sensitive, so changing only letter
                // case counts as a change and raises a notice.
                if (m_resourceTeamId != value)
                {
                    m_resourceTeamId = value;
                    NotifyPropertyChanged("ResourceTeamId");
                }
            }
        }

        /// <summary>
        /// Gets or sets an optional resource group id to use for resource filtering.
        /// </summary>
        [DataMember(Name = "resourceGroupId")]
        public string ResourceGroupId
        {
            get { return m_resourceGroupId; }
            set
            {
                if (m_resourceGroupId != value)
                {
                    m_resourceGroupId = value;
                    NotifyPropertyChanged("ResourceGroupId");
                }
            }
        }

        /// <summary>
        /// Gets or sets an optional group-by field id.
        /// </summary>
        [DataMember(Name = "groupByFieldId")]
        public string GroupByFieldId
        {
            get { return m_groupByFieldId; }
            set
            {
                if (m_groupByFieldId != value)
                {
                    m_groupByFieldId = value;
                    NotifyPropertyChanged("GroupByFieldId");
                }
            }
        }

        /// <summary>
        /// Gets the default value for GroupByFieldId
        /// </summary>
        [IgnoreDataMember]
        public static string GroupByFieldIdDefault
        {
            get
            {
                // This default is not applied to the field, which starts empty; callers must
                // substitute it themselves when no group-by field is set.
                return "priority";
            }
        }
        #endregion

        #region Public Methods

        #endregion

        #region Private Methods

        #endregion
    }

    #region Private ModelBuilders


    #endregion
}

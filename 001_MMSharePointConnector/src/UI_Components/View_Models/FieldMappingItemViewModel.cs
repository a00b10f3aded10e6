namespace MMSharePointConnector.UI_Components.View_Models
{
    #region - Using Directives -

    using Converters;
    using Elnerex.RemoteData;
    using Elnerex.UI.WPF.ViewModels;
    using System.Collections.ObjectModel;

    #endregion Using Directives

    /// <summary>
    /// This class is used by the FieldMapper to create a detached set of
    /// FieldMappingCandidates that it can initialize without disrupting the
    /// mapping context of the Add-In.
    /// </summary>
    public class FieldMappingItemViewModel : ObservableModel
    {
        #region - Public Properties -

        /// <summary>
        /// Gets or sets whether the item is selected for creation on a Map or not.
        /// </summary>
        public bool IsSelected
        {
            get { return m_isSelected; }
            set
            {
                if (m_isSelected != value)
                {
                    m_isSelected = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the display name of the column in SharePoint.
        /// </summary>
        public string SharePointFieldName
        {
            get { return m_sharePointFieldName; }
            set
            {
                if (m_sharePointFieldName != value)
                {
                    m_sharePointFieldName = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets the internal name of the column in SharePoint.
        /// </summary>
        /// <remarks>Since the field name used by SharePoint internally can differ between system and
        /// non-system columns, a Guid string is used in lieu of the real name due to parsing issues. This
        /// property only acts as a label and is never actually used for setting or getting internal values.</remarks>
        public string SharePointFieldInternalName { get; set; }

        /// <summary>
        /// Gets the XML encoding for the column in SharePoint.
        /// </summary>
        public string SharePointFieldType { get; set; }

        /// <summary>
        /// Gets or sets the available <see cref="TopicField"/>s for this instance.
        /// </summary>
        public ObservableCollection<TopicField> AvailableMindManagerFields
        {
            get { return m_availableMindManagerFields; }
            set
            {
                // This is a reference comparison, so assigning a new collection with the same
                // content still raises a notification.
                if (m_availableMindManagerFields != value)
                {
                    m_availableMindManagerFields = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the MindManager field this instance is associated with.
        /// </summary>
        public TopicField MindManagerField
        {
            get { return m_mindManagerField; }
            set
            {
                if (m_mindManagerField != value)
                {
                    m_mindManagerField = value;
                    NotifyPropertyChanged();
                    // The name is derived from the field, so it is raised with every change to the
                    // field.
                    NotifyPropertyChanged(nameof(MindManagerFieldName));
                }
            }
        }

        /// <summary>
        /// Gets the information necessary to display the localized label for the current <see cref="MindManagerField"/>.
        /// </summary>
        public string MindManagerFieldName => TopicFieldConverter.Convert(MindManagerField);

        #endregion Public Properties

        #region - Private Fields -

        /// <summary>
        /// New items start selected and mapped to Text until changed.
        /// </summary>
        private bool m_isSelected = true;
        private string m_sharePointFieldName = string.Empty;
        private TopicField m_mindManagerField = TopicField.Text;
        private ObservableCollection<TopicField> m_availableMindManagerFields = new ObservableCollection<TopicField>();

        #endregion Private Fields
    }
}

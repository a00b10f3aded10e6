/*
 * Represents one Jira field mapping row, adding to JiraQueryFieldMapping a mapped flag, a display
 * name and the topic fields the field may map to. Per-property validation errors are kept in a
 * dictionary and exposed through IDataErrorInfo. Replacing TopicFieldOptions keeps the selected
 * TopicField within the new options. The NotifyPropertyChanged override cascades change
 * notifications to derived properties such as the tooltip text, its visibility and the
 * single-option shortcut. SetError, ResetError and ResetAllError notify the affected property
 * names by default, so bound controls read the errors again.
 */
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraQueryFieldMappingViewModel : JiraQueryFieldMapping, IDataErrorInfo
    {
        #region Private Members

        private bool m_isMapped;

        private string m_name = string.Empty;

        private ObservableCollection<TopicField> m_topicFieldOptions = new ObservableCollection<TopicField>();

        #endregion

        #region Public properties

        public bool IsMapped
        {
            get { return m_isMapped; }
            set
            {
                if (m_isMapped != value)
                {
                    m_isMapped = value;
                    NotifyPropertyChanged(nameof(IsMapped));
                }
            }
        }

        public string Name
        {
            // The stored name is formatted on each read, for the issuekey field through the
            // issue-key format, while the setter compares against the raw stored name.
            get { return JiraUIUtilities.PrepareFieldNameForUi(m_name, FieldId); }
            set
            {
                if (m_name != value)
                {
                    m_name = value;
                    NotifyPropertyChanged(nameof(Name));
                }
            }
        }

        public ObservableCollection<TopicField> TopicFieldOptions
        {
            get { return m_topicFieldOptions; }
            set
            {
                if (m_topicFieldOptions != value)
                {
                    // The current selection is kept if the new options still contain it.
                    var current = TopicField;

                    m_topicFieldOptions = value;

                    if (!m_topicFieldOptions.Any(f => f == current))
                    {
                        // Otherwise the field's built-in default wins, then the first option, and
                        // an empty list falls back to Property. Example: with options [Tags,
                        // Icons], current Text and no default, Tags is selected.
                        var def = JiraFieldDescription.GetBuildInTopicFieldDefault(FieldId);
                        if (def != null)
                        {
                            current = (TopicField)def;
                        }
                        else
                        {
                            current = m_topicFieldOptions.Any() ? m_topicFieldOptions.First() : TopicField.Property;
                        }
                    }
                    TopicField = current;

                    NotifyPropertyChanged(nameof(TopicFieldOptions), nameof(TopicField));
                }
            }
        }

        public string TopicFieldOptionsTooltip
        {
            // Empty when no TopicField error is stored.
            get { return GetError(nameof(TopicField)); }
        }

        public bool TopicFieldOptionsTooltipVisibility
        {
            // True whenever the error dictionary holds a TopicField key.
            get { return HasError(nameof(TopicField)); }
        }

        public string TopicFieldName
        {
            get { return RemoteDataUtilities.GetTopicFieldName(TopicField); }
        }

        public TopicField TopicFieldSingleOption
        {
            // Falls back to the enum's default value when there are no options.
            get { return TopicFieldOptions.FirstOrDefault(); }
        }

        public bool IsMultiplyTopicFieldOptions
        {
            // True for two or more options.
            get { return (TopicFieldOptions.Count > 1); }
        }

        #endregion

        #region IDataErrorInfo Members

        string IDataErrorInfo.Error
        {
            get => GetErrors();
        }

        string IDataErrorInfo.this[string columnName]
        {
            get => GetError(columnName);
        }

        #endregion

        #region Public methods

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // Single-name calls re-enter this override, so IsMapped notifies the tooltip, which in
            // turn notifies its visibility.
            switch (propertyName)
            {
                case nameof(IsMapped):
                    // Change in the Mapped state may require show/hide TopicFieldOptionsTooltip
                    NotifyPropertyChanged(nameof(TopicFieldOptionsTooltip));
                    break;
                case nameof(TopicField):
                    NotifyPropertyChanged(nameof(TopicFieldName), nameof(TopicFieldOptionsTooltip));
                    break;
                case nameof(TopicFieldOptions):
                    NotifyPropertyChanged(nameof(TopicFieldSingleOption), nameof(IsMultiplyTopicFieldOptions));
                    break;
                case nameof(TopicFieldOptionsTooltip):
                    NotifyPropertyChanged(nameof(TopicFieldOptionsTooltipVisibility));
                    break;
            }
        }

        public void SetError(string propertyName, string error, bool notifyPropertyChanged = true)
        {
            // Stores only a changed error. A missing entry reads as empty, so an empty error on a
            // clean property stores nothing and raises nothing.
            if (GetError(propertyName) != error)
            {
                m_errors[propertyName] = error;

                // With notifyPropertyChanged false the error changes without any notification.
                if (notifyPropertyChanged)
                {
                    NotifyPropertyChanged(propertyName);
                }
            }
        }

        public string GetError(string propertyName)
        {
            string error;

            m_errors.TryGetValue(propertyName, out error);

            // Missing entries and stored nulls both read as empty.
            return error ?? string.Empty;
        }

        public string GetErrors()
        {
            // One stored error per line; empty when none are stored.
            return string.Join("\n", m_errors.Values) ?? string.Empty;
        }

        public bool HasError(string propertyName)
        {
            // Tests the key only, so any stored entry counts, whatever its text.
            return m_errors.ContainsKey(propertyName);
        }

        public bool HasErrors()
        {
            return m_errors.Any();
        }

        public void ResetError(string propertyName, bool notifyPropertyChanged = true)
        {
            // Unknown names are ignored and raise no notification.
            if (HasError(propertyName))
            {
                m_errors.Remove(propertyName);

                if (notifyPropertyChanged)
                {
                    NotifyPropertyChanged(propertyName);
                }
            }
        }

        public void ResetAllError(bool notifyPropertyChanged = true)
        {
            // Keys are copied before Clear so the affected properties can still be notified
            // afterwards.
            var properties = m_errors.Keys.ToList();

            m_errors.Clear();

            if (notifyPropertyChanged && properties.Any())
            {
                properties.ForEach(p => NotifyPropertyChanged(p));
            }
        }

        #endregion

        #region Private members

        /// <summary>
        /// Maps a property name to its error text, keyed by the names the IDataErrorInfo indexer
        /// receives.
        /// </summary>
        private Dictionary<string, string> m_errors = new Dictionary<string, string>();

        #endregion
    }
}

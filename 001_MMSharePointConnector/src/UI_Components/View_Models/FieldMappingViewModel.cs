namespace MMSharePointConnector.UI_Components.View_Models
{
    #region - Using Directives -

    using Converters;
    using Data;
    using Elnerex.RemoteData;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.ComponentModel;
    using System.Linq;

    #endregion Using Directives

    /// <summary>
    /// Represents the View Model for a mapping between a SharePoint List field element and a MindManager Topic field element.
    /// </summary>
    /// <remarks>
    /// This class is, in essence, a wrapper for the <see cref="SPFieldMapping"/> class, which defines the mapping between a
    /// SharePoint List's Column element, and a MindManager Topic's Field element. In addition to providing data bindings that are
    /// WPF-friendly, it also serves as the basis for the communication between the WPF controls and MindManager Add-In.
    /// </remarks>
    public class FieldMappingViewModel : MappableViewModel, IDataErrorInfo
    {
        #region - Constructors -

        /// <summary>
        /// Creates an instance that wraps an already-defined mapping.
        /// </summary>
        /// <param name="fieldMapping">The object to wrap.</param>
        /// <param name="availableFields">All of the allowed topic fields.</param>
        /// <param name="isMapped">Whether the <see cref="SPFieldMapping.TopicField"/> has a specific mapping to a MM CommandBarMap ID.</param>
        public FieldMappingViewModel(SPFieldMapping fieldMapping, IEnumerable<TopicField> availableFields, bool isMapped)
        {
            m_fieldMapping = fieldMapping;
            // The options are passed into the private setter, which can replace the current
            // TopicField when it is not among the options.
            TopicFieldOptions = new ObservableCollection<TopicField>(availableFields);
            IsMapped = isMapped;
        }

        #endregion Constructors

        #region - Public Properties -

        /// <summary>
        /// Represents the wrapped version of the MindManger Topic field being mapped.
        /// </summary>
        public TopicField TopicField
        {
            get { return m_fieldMapping.TopicField; }
            set
            {
                if (m_fieldMapping.TopicField != value)
                {
                    m_fieldMapping.TopicField = value;
                    NotifyPropertyChanged(nameof(TopicField), nameof(TopicFieldName));
                }
            }
        }

        /// <summary>
        /// Represents the localized name of the MindManger Topic field being mapped.
        /// </summary>
        public string TopicFieldName => TopicFieldConverter.Convert(TopicField);

        /// <summary>
        /// All of the allowed <see cref="TopicField"/> options for this instance.
        /// </summary>
        public ObservableCollection<TopicField> TopicFieldOptions
        {
            get => m_topicFieldOptions;
            private set
            {
                // A value equal to the current options is ignored entirely, including the field
                // check and the count update.
                if (!Elnerex.EnumerableEqualityUtilities.Equals(m_topicFieldOptions, value, null, true))
                {
                    var topicFieldCached = TopicField;
                    m_topicFieldOptions = value ?? new ObservableCollection<TopicField>();

                    // Cache the pre-existing value for the field.
                    // Ensure it still is present in the collection.
                    if (!m_topicFieldOptions.Any(f => f == topicFieldCached))
                    {
                        // tempLabel and newLabel are computed but not used anywhere in this
                        // method.
                        var tempLabel = TopicFieldConverter.Convert(topicFieldCached);

                        // Here, we convert the UUID header field to the Identifier header field
                        // since that's the intent of the user when we reach this point.
                        TopicField newField;
                        // If no identifier field is offered, the fallback is the first option, or
                        // Text when the list is empty.
                        if (topicFieldCached == TopicField.UUID || topicFieldCached == TopicField.ElnerexGuid)
                        {
                            newField = m_topicFieldOptions.FirstOrDefault(f => f == TopicField.Identifier || f == TopicField.MetadataIdentifier);
                            // FirstOrDefault returns the enum default when nothing matches.
                            if (newField == default(TopicField))
                            {
                                newField = m_topicFieldOptions.Any() ? m_topicFieldOptions.First() : TopicField.Text;
                            }
                        }

                        // Otherwise, choose the first in the list.
                        else
                        {
                            newField = m_topicFieldOptions.Any() ? m_topicFieldOptions.First() : TopicField.Text;
                        }

                        var newLabel = TopicFieldConverter.Convert(newField);

                        TopicField = newField;
                        NotifyPropertyChanged(nameof(TopicFieldOptions), nameof(TopicField));
                    }
                    else
                    {
                        NotifyPropertyChanged(nameof(TopicFieldOptions));
                    }

                    // Skip(1).Any() is true only when there are at least two options, without
                    // counting the whole collection.
                    IsMultipleFieldOptions = m_topicFieldOptions.Skip(1).Any();
                }
            }
        }

        /// <summary>
        /// Whether there are multiple options available to map for this instance.
        ///  </summary>
        /// <remarks>
        /// This value for this property must be explicitly set in the implementing view or view model when
        /// adding or removing from within a particular collection, and is not otherwise observable within
        /// this VM instance. Do not bind directly to this property, as it's not part of a stable contract.
        /// </remarks>
        public bool IsMultipleFieldOptions
        {
            get => m_isMultipleFieldOptions;
            set
            {
                if (m_isMultipleFieldOptions != value)
                {
                    m_isMultipleFieldOptions = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Determines whether any property currently has an error message.
        /// </summary>
        public bool HasErrors => m_errors.Any(kvp => !string.IsNullOrEmpty(kvp.Value));

        /// <summary>
        /// Gets the display name for the SP field being synchronized.
        /// </summary>
        public string DisplayName => m_fieldMapping.DisplayName?.Trim() ?? string.Empty;

        /// <summary>
        /// Gets the internal name for the SP field being synchronized.
        /// </summary>
        public string InternalName => m_fieldMapping.InternalName;

        /// <summary>
        /// Gets the internal object being wrapped.
        /// </summary>
        internal SPFieldMapping FieldMapping => m_fieldMapping;

        #endregion Public Properties

        #region - Public Methods -

        /// <summary>
        /// Gets a message that indicates any errors that currently occurred when setting a
        /// property.
        /// </summary>
        public string Error => GetErrors();

        /// <summary>
        /// Gets the error message for a class property.
        /// </summary>
        /// <param name="columnName">The name of the property to retrieve the error for.</param>
        /// <returns>The error message for the property.</returns>
        public string this[string columnName] => GetError(columnName);

        #endregion Public Methods

        #region - IDataErrorInfo Methods -

        /// <summary>
        /// Determines whether a property has an associated error.
        /// </summary>
        /// <param name="propertyName">The property to check for having an error.</param>
        /// <returns><see langword="true"/> if the property has an error; <see langword="false"/> otherwise.</returns>
        public bool HasError(string propertyName) => m_errors.TryGetValue(propertyName, out var errorString) ? !string.IsNullOrEmpty(errorString) : false;

        /// <summary>
        /// Gets all of the error messages concatenated for this instance.
        /// </summary>
        /// <returns>The concatenation of all of the error messages described for this instance.</returns>
        public string GetErrors() => string.Join("\n", m_errors.Values) ?? string.Empty;

        /// <summary>
        /// Gets the error message for the given property.
        /// </summary>
        /// <param name="columnName">The name of the property to retrieve the associated error for.</param>
        /// <returns>The error message for the property.</returns>
        public string GetError(string columnName)
        {
            // A missing key leaves errorString null, and an unknown property therefore reports an
            // empty message.
            m_errors.TryGetValue(columnName, out string errorString);
            return errorString ?? string.Empty;
        }

        /// <summary>
        /// Sets the error message(s) for the given property - currently supports one error message per property.
        /// </summary>
        /// <param name="propertyName">Name of the related property the specified error pretains to.</param>
        /// <param name="error">The error message to be associated with the given property.</param>
        /// <param name="notifyPropertyChanged">Whether to raise property change notifications for the change.</param>
        public void SetError(string propertyName, string error, bool notifyPropertyChanged = true)
        {
            // Setting an empty string stores a key that HasErrors does not count as an error.
            if (GetError(propertyName) != error)
            {
                bool hasErrorCache = HasErrors;
                m_errors[propertyName] = error;

                if (notifyPropertyChanged)
                {
                    NotifyPropertyChanged(propertyName);
                    if (HasErrors != hasErrorCache)
                        NotifyPropertyChanged(nameof(HasErrors));
                }
            }
        }

        /// <summary>
        /// Clears the error message a given property.
        /// </summary>
        /// <param name="propertyName">The name of the property to be reset.</param>
        public void ResetError(string propertyName, bool notifyPropertyChanged = true)
        {
            if (HasError(propertyName))
            {
                m_errors.Remove(propertyName);
                if (notifyPropertyChanged)
                {
                    NotifyPropertyChanged(propertyName);
                    // HasErrors is raised only when the removal cleared the last error.
                    if (!HasErrors)
                        NotifyPropertyChanged(nameof(HasErrors));
                }
            }
        }

        /// <summary>
        /// Clears the error message for all properties.
        /// </summary>
        public void ResetAllError(bool notifyPropertyChanged = true)
        {
            // The keys are copied before the clear so each one can still be notified afterwards.
            var errorKeyCache = m_errors.Keys.ToList();
            m_errors.Clear();
            if (notifyPropertyChanged && errorKeyCache.Any())
            {
                errorKeyCache.ForEach(p =>
                {
                    NotifyPropertyChanged(p);
                });
                NotifyPropertyChanged(nameof(HasErrors));
            }
        }

        #endregion IDataErrorInfo Methods

        #region - Private Fields -

        private SPFieldMapping m_fieldMapping;
        private bool m_isMultipleFieldOptions;
        private ObservableCollection<TopicField> m_topicFieldOptions = new ObservableCollection<TopicField>();
        private Dictionary<string, string> m_errors = new Dictionary<string, string>();

        #endregion Private Fields
    }
}

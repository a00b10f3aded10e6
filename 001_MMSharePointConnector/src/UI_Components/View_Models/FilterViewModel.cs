/*
 * Holds the editable state of one filter condition for a WPF view (a column, a comparison and a
 * value) and turns it into a Predicate with ToPredicate. Choosing a column through
 * CurrentColumnInfo clears the old value, derives FilterType and resolves CurrentColumn from the
 * merged schema of ListsInfo. Those setters then rebuild the comparison list, the choice list and
 * the numeric limits. The overridden NotifyPropertyChanged acts as a dispatcher: each property
 * name triggers its dependent recalculations before the base event is raised. Schema and
 * mapped-list changes on ListsInfo enter through OnListsInfoPropertyChanged.
 */
namespace MMSharePointConnector.UI_Components.View_Models
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.CompilerServices;

    using Elnerex;
    using Elnerex.UI.WPF.ViewModels;

    using O365Comm.Columns;
    using O365Comm.Connectors;

    using static SPUtils;

    /// <summary>
    /// Model for work with filter settings
    /// </summary>
    public class FilterViewModel : ObservableModel
    {
        #region Inner members

        /// <summary>
        /// Schema column whose name and type match CurrentColumnInfo; null when nothing in the
        /// merged schema matches.
        /// </summary>
        private BaseColumn m_currentColumn;
        /// <summary>
        /// Maps each choice value to its display title; left null for plain choice and people
        /// lists, so titles exist only for Yes/No and date-range choices.
        /// </summary>
        private Dictionary<string, string> m_choicesToTitles;
        private Predicate.Comparisons m_comparison;
        private GeneralDataType m_filterType;
        private System.DateTime? m_filterDateTimeValue;
        /// <summary>
        /// Either null or this instance; FireTemplateHelperChangedEvent toggles it to force the
        /// view to re-evaluate its template.
        /// </summary>
        private FilterViewModel m_templateHelper;
        private IListsInfo m_listsInfo;
        private bool m_allowInputOwnValue;
        private bool m_isDynamicDateRange;
        /// <summary>
        /// True only for an instance built from a predicate, and cleared once the mapped lists
        /// change; while true, a loaded column that is missing from the schema still appears in
        /// AvailableColumnsInfo.
        /// </summary>
        private bool m_keepColumnInfoForRemovedColumn;
        private double? m_filterNumberValue;
        private bool m_useDateValue;
        private bool m_useNumberValue;
        private bool m_integerOnly;

        /// <summary>
        /// Keys are the values stored as FilterValue for a dynamic date range, with the empty key
        /// as the "any" entry; they must match the list built in UpdateFilterChoices for titles to
        /// resolve.
        /// </summary>
        private static readonly Dictionary<string, string> DatesRangeNames =
            new Dictionary<string, string>
                {
                    {
                        string.Empty,
                        Properties.Resources.DateRange_Any
                    },
                    {
                        "LastMonth",
                        Properties.Resources.DateRange_LastMonth
                    },
                    {
                        "LastWeek",
                        Properties.Resources.DateRange_LastWeek
                    },
                    {
                        "Yesterday",
                        Properties.Resources.DateRange_Yesterday
                    },
                    {
                        "Today",
                        Properties.Resources.DateRange_Today
                    },
                    {
                        "Tomorrow",
                        Properties.Resources.DateRange_Tomorrow
                    },
                    {
                        "ThisWeek",
                        Properties.Resources.DateRange_ThisWeek
                    },
                    {
                        "NextWeek",
                        Properties.Resources.DateRange_NextWeek
                    },
                    {
                        "ThisMonth",
                        Properties.Resources.DateRange_ThisMonth
                    },
                    {
                        "NextMonth",
                        Properties.Resources.DateRange_NextMonth
                    },
                    {
                        "BeforeToday",
                        Properties.Resources.DateRange_BeforeToday
                    },
                    {
                        "AfterToday",
                        Properties.Resources.DateRange_AfterToday
                    },
                    {
                        "OnOrBeforeToday",
                        Properties.Resources.DateRange_OnOrBeforeToday
                    },
                    {
                        "OnOrAfterToday",
                        Properties.Resources.DateRange_OnOrAfterToday
                    }
                };

        /// <summary>
        /// The keys "1" and "0" become the choice list and the stored FilterValue for Boolean
        /// columns; the values are only display titles.
        /// </summary>
        private static readonly Dictionary<string, string> YesNoNames = new Dictionary<string, string>
                                                                            {
                                                                                {
                                                                                    "1",
                                                                                    Properties.Resources.Filter_YesNo_Yes
                                                                                },
                                                                                {
                                                                                    "0",
                                                                                    Properties.Resources.Filter_YesNo_No
                                                                                }
                                                                            };

        /// <summary>
        /// Replaced wholesale by the FilterType setter; subscribed so that in-place edits still
        /// raise an AvailableComparisons notification.
        /// </summary>
        private System.Collections.ObjectModel.ObservableCollection<Predicate.Comparisons> m_availableComparisons =
            new System.Collections.ObjectModel.ObservableCollection<Predicate.Comparisons>();

        private
            System.Collections.ObjectModel.ObservableCollection<ColumnInfoViewModel>
            m_availableColumnsInfo =
                new System.Collections.ObjectModel.ObservableCollection<ColumnInfoViewModel>();

        private System.Collections.ObjectModel.ObservableCollection<string> m_availableChoices =
            new System.Collections.ObjectModel.ObservableCollection<string>();

        /// <summary>
        /// Starts as an empty info, so the Equals call in the CurrentColumnInfo setter never runs
        /// on null.
        /// </summary>
        private ColumnInfoViewModel m_currentColumnInfo = new ColumnInfoViewModel();
        private string m_filterValue = string.Empty;
        private string m_filterPlaceholderText = string.Empty;
        /// <summary>
        /// Unbounded range and two decimal places are the defaults until a numeric column sets its
        /// own limits.
        /// </summary>
        private double m_minNumber = double.MinValue;
        private double m_maxNumber = double.MaxValue;
        private int m_decimalPlaces = 2;

        #endregion

        #region Ctors

        /// <summary>
        /// Instantiates new FilterViewModel instancee
        /// </summary>
        /// <param name="listsInfo">Lists information for calculate available fields</param>
        internal FilterViewModel(IListsInfo listsInfo)
        {
            // Hooks the initial collections before ListsInfo is assigned, so the cascade started
            // by that assignment works on collections that already forward their changes.
            InitCollections();

            // A non-null value starts the chain ListsInfo → AvailableColumns →
            // AvailableColumnsInfo that fills the column list; with null the setter returns early
            // and the list stays empty.
            ListsInfo = listsInfo;
        }

        /// <summary>
        /// Instantiates new FilterViewModel instance
        /// </summary>
        /// <param name="listsInfo">Lists information for calculate available fields</param>
        /// <param name="predicate">Initial filter setting values</param>
        public FilterViewModel(IListsInfo listsInfo, Predicate predicate) : this(listsInfo)
        {
            // Set before the column is assigned, so the column-list rebuild triggered by the next
            // line can keep a predicate column that the schema lacks.
            m_keepColumnInfoForRemovedColumn = true;

            // The predicate name is passed for both name arguments. Assigning it resolves
            // FilterType, CurrentColumn, the comparisons and the numeric settings, which the
            // following lines rely on.
            CurrentColumnInfo = new ColumnInfoViewModel(predicate.Name, predicate.Name, predicate.Type);
            // Applied after the column so that the comparison list for its type already exists; a
            // comparison outside that list is ignored and the default pick stays.
            CurrentComparison = predicate.Comparison;

            // Must come before the value is read because UseDateValue is recomputed from it; for a
            // dynamic range UseDateValue is false, so a value such as "Today" lands in
            // FilterValue.
            IsDynamicDateRange = predicate.IsTemporal;

            // When a date value fails to parse, control falls to the else-if; for a date column
            // UseNumberValue is false, so the raw text ends up in FilterValue.
            if (UseDateValue
                && System.DateTime.TryParse(predicate.Value, out var temp))
            {
                FilterDateTimeValue = temp;
            }
            else if (UseNumberValue)
            {
                if (!string.IsNullOrEmpty(predicate.Value))
                {
                    // Uses the column's decimal places, or -1 when the current column is not a
                    // NumberBase.
                    var filterDoubleValue = NumberBase.SPNumberToDouble(
                            predicate.Value,
                            (CurrentColumn as NumberBase)?.NumberOfDecimalPlaces ?? -1);
                    // Percentages are held as fractions and shown scaled, so a stored 0.25 appears
                    // as 25; GetNumberValue divides by 100 again.
                    FilterNumberValue = IsPercentage ? filterDoubleValue * 100 : filterDoubleValue;
                }
            }
            else
            {
                FilterValue = predicate.Value;
            }
        }
        #endregion Ctors

        #region Accessors

        /// <summary>
        /// Available columns to filter
        /// </summary>
        private IEnumerable<BaseColumn> AvailableColumns => ListsInfo?.MergedSchema ?? Enumerable.Empty<BaseColumn>();

        /// <summary>
        /// Available fields for filtering
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<ColumnInfoViewModel> AvailableColumnsInfo
        {
            get => m_availableColumnsInfo;
            private set
            {
                // Skips the swap when the library equality check reports the collections equal,
                // which avoids re-subscribing and a redundant notification.
                if (Elnerex.EnumerableEqualityUtilities.Equals(m_availableColumnsInfo, value, null, true))
                {
                    return;
                }

                // Moves the handler from the old collection to the new one, so only the current
                // collection forwards changes; null is replaced by an empty collection.
                UnsubscribeCollectionChangedEvent(m_availableColumnsInfo);

                m_availableColumnsInfo = value
                                         ?? new System.Collections.ObjectModel.ObservableCollection
                                                <ColumnInfoViewModel>();

                SubscribeCollectionChangedEvent(m_availableColumnsInfo);

                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Gets and sets current column
        /// </summary>
        public ColumnInfoViewModel CurrentColumnInfo
        {
            get => m_currentColumnInfo;
            set
            {
                // Null is normalised to an empty info, so the getter never returns null.
                var temp = value ?? new ColumnInfoViewModel();
                if (m_currentColumnInfo.Equals(temp))
                {
                    return;
                }

                // Captured before the change so that HasColumnName is raised only when it actually
                // flips.
                var prevHasColumnName = HasColumnName;
                // Runs before the new column is applied, so a value entered for the previous
                // column never carries over; for the same reason the constructor assigns the value
                // only after the column.
                ClearValues();

                m_currentColumnInfo = temp;
                // The FilterType setter rebuilds the comparisons and, through the dispatcher, the
                // choices and the date mode.
                FilterType = GetDataType(temp.Type);
                // Matches on both name and type, so a column with the same name but another type
                // resolves to null. When a match is found, the CurrentColumn setter assigns
                // CurrentColumnInfo again from the schema column, and that re-entrant call returns
                // early only if the new info equals the current one.
                CurrentColumn = string.IsNullOrEmpty(temp.InternalName)
                    ? null
                    : AvailableColumns.FirstOrDefault(cl => cl.Name == temp.InternalName && cl.Type == temp.Type);

                if (prevHasColumnName != HasColumnName)
                {
                    NotifyPropertyChanged(nameof(HasColumnName));
                }

                // Recomputed after the column is resolved, because only person columns get a
                // placeholder.
                FilterPlaceholderText = GetFilterPlaceholderText();
                // The dispatcher reacts by rebuilding the column list and refreshing
                // TemplateHelper.
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Resolved schema column; its setter derives the editor mode and all numeric limits from
        /// the column's type.
        /// </summary>
        public BaseColumn CurrentColumn
        {
            get => m_currentColumn;
            private set
            {
                if (m_currentColumn == value)
                {
                    return;
                }

                m_currentColumn = value;
                if (m_currentColumn != null)
                {
                    // Syncs the info from the schema column; this re-enters the CurrentColumnInfo
                    // setter, which clears values if the info differs.
                    CurrentColumnInfo = new ColumnInfoViewModel(m_currentColumn);
                }

                // Recomputed here because Choice columns override the type-based rule.
                AllowInputOwnValue = IsAllowInputOwnValue();

                var nv = m_currentColumn as NumberBase;

                // Assigns UseNumberValue and keeps the result: any NumberBase column switches the
                // editor to numeric input.
                var nbCkeckActive = UseNumberValue = nv != null;
                // Column limits are used only when both are active and min < max; for example min
                // 10 with max 5 is ignored and the full range applies.
                var canValidate = nbCkeckActive && nv.MinValueActive && nv.MaxValueActive
                                                && (nv.ActualMinValue < nv.ActualMaxValue);

                IsIntegerOnly = nv is Integer;

                // Example: a percentage Number column with limits 0 and 1 gives MinNumber 0 and
                // MaxNumber 100. Without usable limits an integer column gets the int range, which
                // keeps the value within Convert.ToInt32 in GetNumberValue.
                MinNumber = canValidate
                                ? (IsPercentage ? nv.ActualMinValue * 100 : nv.ActualMinValue)
                                : (IsIntegerOnly ? int.MinValue : double.MinValue);
                MaxNumber = canValidate
                                ? IsPercentage ? nv.ActualMaxValue * 100 : nv.ActualMaxValue
                                : IsIntegerOnly
                                    ? int.MaxValue
                                    : double.MaxValue;
                // Integer columns get 0 places; other numeric columns use their own count when it
                // is non-negative; everything else falls back to 2.
                DecimalPlaces = IsIntegerOnly
                                    ? 0
                                    : nbCkeckActive && nv.NumberOfDecimalPlaces >= 0 ? nv.NumberOfDecimalPlaces : 2;

                // The dispatcher reacts by recomputing the choice list for the new column.
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Gets the indicator of whether the column name exists
        /// </summary>
        public bool HasColumnName => !string.IsNullOrEmpty(CurrentColumnInfo.InternalName);

        /// <summary>
        /// Gets and sets the filter's data type
        /// </summary>
        public GeneralDataType FilterType
        {
            get => m_filterType;
            private set
            {
                if (m_filterType == value)
                {
                    return;
                }

                m_filterType = value;
                // GetComparisons decides the comparisons for the new type; the
                // AvailableComparisons setter then repairs CurrentComparison if it is no longer
                // offered.
                AvailableComparisons =
                    new System.Collections.ObjectModel.ObservableCollection<Predicate.Comparisons>(
                        GetComparisons(value, false));

                // Boolean filters forbid free input unless the column is a Choice that allows it.
                AllowInputOwnValue = IsAllowInputOwnValue();

                // The dispatcher reacts by updating the choices and UseDateValue.
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Gets and sets the filter's comparisons
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<Predicate.Comparisons> AvailableComparisons
        {
            get => m_availableComparisons;
            private set
            {
                if (Elnerex.EnumerableEqualityUtilities.Equals(m_availableComparisons, value, null, true))
                {
                    return;
                }

                UnsubscribeCollectionChangedEvent(m_availableComparisons);

                m_availableComparisons = value
                                         ?? new System.Collections.ObjectModel.ObservableCollection
                                                <Predicate.Comparisons>();

                SubscribeCollectionChangedEvent(m_availableComparisons);

                // Checked after the field is swapped, because the CurrentComparison setter accepts
                // only members of the new list; a comparison still offered for the new type is
                // kept.
                if (!m_availableComparisons.Contains(CurrentComparison))
                {
                    CurrentComparison = GetDefaultComparison(m_availableComparisons);
                }

                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Gets and sets the comparison at the filter source
        /// </summary>
        public Predicate.Comparisons CurrentComparison
        {
            get => m_comparison;
            set
            {
                // Values outside AvailableComparisons are silently ignored, including every value
                // while the list is empty.
                if (m_comparison != value && AvailableComparisons.Contains(value))
                {
                    m_comparison = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets the selected filtering values
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<string> FilterChoices => m_availableChoices;

        /// <summary>
        /// Gets the selected filtering values  with titles
        /// </summary>
        public IReadOnlyDictionary<string, string> ChoicesToTitles => m_choicesToTitles;

        /// <summary>
        /// Gets or sets whether we can specify our own value
        /// </summary>
        public bool AllowInputOwnValue
        {
            // Also recomputed whenever the column or type changes, which overwrites any value set
            // from outside.
            get => m_allowInputOwnValue;
            set
            {
                if (m_allowInputOwnValue != value)
                {
                    m_allowInputOwnValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets filter values
        /// </summary>
        public string FilterValue
        {
            get => m_filterValue;
            set
            {
                // Null becomes empty, so GetHasValue can test emptiness alone.
                value = value ?? string.Empty;
                if (m_filterValue != value)
                {
                    m_filterValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets and sets filters date values
        /// </summary>
        public System.DateTime? FilterDateTimeValue
        {
            get => m_filterDateTimeValue;
            set
            {
                if (m_filterDateTimeValue != value)
                {
                    m_filterDateTimeValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets is dynamic date range filter
        /// </summary>
        public bool IsDynamicDateRange
        {
            get => m_isDynamicDateRange;
            set
            {
                if (m_isDynamicDateRange != value)
                {
                    m_isDynamicDateRange = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets and sets the placeholder hint text for value in 'FilterValue' property.
        /// Place holder text would be shown when 'FilterValue' is invalid (or empty).
        /// </summary>
        public string FilterPlaceholderText
        {
            get => m_filterPlaceholderText;
            set
            {
                // Unlike FilterValue, null is stored as given here.
                if (m_filterPlaceholderText != value)
                {
                    m_filterPlaceholderText = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the filter's number values
        /// </summary>
        public double? FilterNumberValue
        {
            get => m_filterNumberValue;
            set
            {
                if (m_filterNumberValue != value)
                {
                    m_filterNumberValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets and sets is a number a filter value
        /// </summary>
        public bool UseNumberValue
        {
            get => m_useNumberValue;
            set
            {
                if (m_useNumberValue != value)
                {
                    m_useNumberValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Gets and sets is a number a integer
        /// </summary>
        public bool IsIntegerOnly
        {
            get => m_integerOnly;
            set
            {
                if (m_integerOnly != value)
                {
                    m_integerOnly = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public double MinNumber
        {
            get => m_minNumber;
            set
            {
                if (m_minNumber != value)
                {
                    m_minNumber = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public double MaxNumber
        {
            get => m_maxNumber;
            set
            {
                if (m_maxNumber != value)
                {
                    m_maxNumber = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public int DecimalPlaces
        {
            get => m_decimalPlaces;
            set
            {
                if (m_decimalPlaces != value)
                {
                    m_decimalPlaces = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// True only in numeric mode for a Number column marked as a percentage; the CurrentColumn
        /// setter reads it after assigning UseNumberValue.
        /// </summary>
        internal bool IsPercentage
            => UseNumberValue && (CurrentColumn as O365Comm.Columns.Number)?.Percentage
               == true;

        /// <summary>
        /// Set only by the dispatcher: true for Date filters that are not dynamic ranges.
        /// </summary>
        internal bool UseDateValue
        {
            get => m_useDateValue;
            set
            {
                if (m_useDateValue != value)
                {
                    m_useDateValue = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Checks the value field of whichever editor mode is active.
        /// </summary>
        internal bool HasValue => GetHasValue();

        /// <summary>
        /// True once a column with name and type, a comparison other than None and a value are all
        /// present.
        /// </summary>
        internal bool IsComplited => GetIsCompleted();

        /// <summary>
        /// Gets and sets the UI helper view model for use in controls
        /// </summary>
        public FilterViewModel TemplateHelper
        {
            // Its value is either null or this instance; refreshed on editor-mode changes so that
            // bound templates re-select.
            get => m_templateHelper;
            private set
            {
                if (m_templateHelper != value)
                {
                    m_templateHelper = value;
                    NotifyPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Available lists information for filtering
        /// </summary>
        internal IListsInfo ListsInfo
        {
            get => m_listsInfo;
            set
            {
                // Moves the PropertyChanged handler from the previous source to the new one, so a
                // replaced lists info no longer drives this model.
                if (m_listsInfo == value)
                {
                    return;
                }

                if (m_listsInfo != null)
                {
                    m_listsInfo.PropertyChanged -= OnListsInfoPropertyChanged;
                }

                m_listsInfo = value;

                if (m_listsInfo != null)
                {
                    m_listsInfo.PropertyChanged += OnListsInfoPropertyChanged;
                }

                // The dispatcher forwards this as an AvailableColumns change, which rebuilds the
                // column list.
                NotifyPropertyChanged();
            }
        }

        #endregion Accessors


        /// <inheritdoc/>
        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // Each case updates dependent state before the base event is raised, so listeners
            // always see consistent values; setters called here can re-enter this method with
            // their own names.
            switch (propertyName)
            {
                // AvailableColumns has no setter and is used only as a signal name. A column that
                // is no longer present resolves CurrentColumn to null, then the list is rebuilt.
                case nameof(AvailableColumns):
                    if (CurrentColumnInfo.HasNameAndType())
                    {
                        CurrentColumn = AvailableColumns.FirstOrDefault(
                            cl => cl.Name == CurrentColumnInfo.InternalName && cl.Type == CurrentColumnInfo.Type);
                    }

                    AvailableColumnsInfo = GetAvailableColumnsInfo();
                    break;

                case nameof(CurrentColumn):
                    UpdateFilterChoices();
                    break;

                // Example: a Date filter switched to dynamic gets UseDateValue false and the
                // date-range keys as choices.
                case nameof(IsDynamicDateRange):
                    UpdateFilterChoices();
                    UseDateValue = FilterType == GeneralDataType.Date && !IsDynamicDateRange;
                    break;

                case nameof(FilterType):
                    UpdateFilterChoices();
                    UseDateValue = FilterType == GeneralDataType.Date && !IsDynamicDateRange;
                    break;

                // Any of these changes which editor the view needs, so TemplateHelper is toggled
                // to force a rebinding.
                case nameof(FilterChoices):
                case nameof(UseDateValue):
                case nameof(UseNumberValue):
                    FireTemplateHelperChangedEvent();
                    break;

                case nameof(ListsInfo):
                    NotifyPropertyChanged(nameof(AvailableColumns));
                    break;

                // Rebuilt because whether a kept entry is added depends on the current info.
                case nameof(CurrentColumnInfo):
                    AvailableColumnsInfo = GetAvailableColumnsInfo();

                    FireTemplateHelperChangedEvent();
                    break;
            }

            // Raised last, after all dependent properties have already been updated.
            base.NotifyPropertyChanged(propertyName);
        }

        private void OnListsInfoPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // A schema change re-resolves the current column and rebuilds the column list.
                case nameof(ListsInfo.MergedSchema):
                    NotifyPropertyChanged(nameof(AvailableColumns));
                    break;

                case nameof(ListsInfo.MappedLists):
                    // Once the mapped lists change, a missing loaded column is no longer kept (it
                    // drops out on the next list rebuild), and people choices are recomputed for
                    // the new sites.
                    m_keepColumnInfoForRemovedColumn = false;
                    UpdateFilterChoices();
                    break;
            }
        }

        /// <summary>
        /// Links the CollectionChanged event to internal handler
        /// </summary>
        /// <param name="collection"></param>
        private void SubscribeCollectionChangedEvent(System.Collections.Specialized.INotifyCollectionChanged collection)
        {
            if (collection != null)
            {
                collection.CollectionChanged += OnInternalCollectionChanged;
            }
        }

        /// <summary>
        /// Unlinks the CollectionChanged event from internal handler
        /// </summary>
        /// <param name="collection"></param>
        private void UnsubscribeCollectionChangedEvent(
            System.Collections.Specialized.INotifyCollectionChanged collection)
        {
            if (collection != null)
            {
                collection.CollectionChanged -= OnInternalCollectionChanged;
            }
        }

        /// <summary>
        /// Processes collections changes of this model
        /// </summary>
        private void OnInternalCollectionChanged(
            object sender,
            System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // Compares references with sender; a collection that has been replaced is
            // unsubscribed, so it never reaches this check.
            if (sender == FilterChoices)
            {
                NotifyPropertyChanged(nameof(FilterChoices));
            }
            else if (sender == AvailableColumnsInfo)
            {
                NotifyPropertyChanged(nameof(AvailableColumnsInfo));
            }
            else if (sender == AvailableComparisons)
            {
                NotifyPropertyChanged(nameof(AvailableComparisons));
            }
        }

        /// <summary>
        /// Converts the predicate to current model settings
        /// </summary>
        public Predicate ToPredicate() 
            => !UseDateValue
                   ? new Predicate(
                       CurrentColumnInfo.InternalName,
                       CurrentColumnInfo.Type,
                       CurrentComparison,
                       UseNumberValue ? GetNumberValue() : FilterValue,
                       false)
                   : new Predicate(
                       CurrentColumnInfo.InternalName,
                       CurrentColumnInfo.Type,
                       CurrentComparison,
                       FilterDateTimeValue ?? System.DateTime.MinValue);

        /// <summary>
        /// Subscribes the three field-initialised collections; the setters handle the subscription
        /// of later replacements.
        /// </summary>
        private void InitCollections()
        {
            SubscribeCollectionChangedEvent(m_availableColumnsInfo);
            SubscribeCollectionChangedEvent(m_availableComparisons);
            SubscribeCollectionChangedEvent(m_availableChoices);
        }

        /// <summary>
        /// Reads the field that matches the active mode; for example, in numeric mode a non-empty
        /// FilterValue still counts as no value while FilterNumberValue is null.
        /// </summary>
        private bool GetHasValue() =>
            !UseDateValue
                ? !UseNumberValue
                      ? !string.IsNullOrEmpty(FilterValue)
                      : FilterNumberValue != null
                : FilterDateTimeValue != null;

        private bool GetIsCompleted()
            => CurrentColumnInfo.HasNameAndType() && CurrentComparison != Predicate.Comparisons.None && HasValue;

        private System.Collections.ObjectModel.ObservableCollection<ColumnInfoViewModel> GetAvailableColumnsInfo()
        {
            var res = new System.Collections.ObjectModel.ObservableCollection<ColumnInfoViewModel>();

            // Keeps the loaded column only while it is selected with a comparison, the keep flag
            // is still set and the schema has no matching column.
            if (!string.IsNullOrEmpty(
                    CurrentColumnInfo.InternalName) //column is selected
                && CurrentComparison != Predicate.Comparisons.None //comparison is selected
                && m_keepColumnInfoForRemovedColumn //mapping is changed.
                && CurrentColumn == null) //columns is not found
                //just keep col info
            {
                res.Add(CurrentColumnInfo);
            }

            // Schema columns follow the kept entry, so a missing column stays at the top of the
            // list.
            AvailableColumns
                .Select(cl => new ColumnInfoViewModel(cl))
                .ForEach(ci => res.Add(ci));

            return res;
        }

        /// <summary>
        /// The first matching branch wins, in the order Boolean, Choice with choices, person column
        /// with mapped lists, dynamic date range, and none. For example, a Choice column with a
        /// dynamic range set still shows its choices.
        /// </summary>
        private void UpdateFilterChoices()
        {
            if (FilterType == GeneralDataType.Boolean)
            {
                SetFilterChoices(
                    new System.Collections.ObjectModel.ObservableCollection<string>(YesNoNames.Keys),
                    YesNoNames);
            }
            else if (CurrentColumn is Choice choice && choice.Choices?.Any() == true)
            {
                SetFilterChoices(new System.Collections.ObjectModel.ObservableCollection<string>(choice.Choices));
            }
            else if (PersonOrGroup.IsValidColumnType(CurrentColumnInfo.Type) && ListsInfo?.MappedLists.Any() == true)
            {
                // May return null when the type is a person type but CurrentColumn is not a
                // PersonOrGroup; SetFilterChoices then stores an empty list.
                SetFilterChoices(GetUsersCollection());
            }
            else if (IsDynamicDateRange)
            {
                // The order here is the display order, and each key needs an entry in
                // DatesRangeNames.
                var dates = new System.Collections.ObjectModel.ObservableCollection<string>
                                {
                                    // priorities by spec.
                                    string.Empty,
                                    "LastMonth",
                                    "LastWeek",
                                    "Yesterday",
                                    "Today",
                                    "Tomorrow",
                                    "ThisWeek",
                                    "NextWeek",
                                    "ThisMonth",
                                    "NextMonth",
                                    "BeforeToday",
                                    "AfterToday",
                                    "OnOrBeforeToday",
                                    "OnOrAfterToday"
                                };

                SetFilterChoices(dates, DatesRangeNames);
            }
            else
            {
                // Clears the choices to an empty collection and sets the titles to null.
                SetFilterChoices(null);
            }
        }

        private void SetFilterChoices(
            System.Collections.ObjectModel.ObservableCollection<string> values,
            Dictionary<string, string> valueToTitle = null)
        {
            // The collection is replaced if either the values or the titles differ, even when only
            // the titles changed.
            var newAvail = !Elnerex.EnumerableEqualityUtilities.Equals(m_availableChoices, values, null, true);
            var newTitles = !Elnerex.DictionaryEqualityUtilities.Equals(m_choicesToTitles, valueToTitle, null);
            if (newAvail || newTitles)
            {
                UnsubscribeCollectionChangedEvent(m_availableChoices);

                m_availableChoices = values ?? new System.Collections.ObjectModel.ObservableCollection<string>();

                m_choicesToTitles = valueToTitle;

                SubscribeCollectionChangedEvent(m_availableChoices);

                if (newTitles)
                {
                    // Raised before FilterChoices, so the titles are ready when the list refresh
                    // reaches the view; the FilterChoices notification also refreshes
                    // TemplateHelper.
                    NotifyPropertyChanged(nameof(ChoicesToTitles));
                }

                NotifyPropertyChanged(nameof(FilterChoices));
            }
        }

        /// <summary>
        /// Called only after MappedLists.Any() succeeded, so ListsInfo is non-null here. Sites are
        /// made distinct, and the HashSet merges duplicate display names across sites and between
        /// members and groups; for example, "Ann" on two sites gives one entry.
        /// </summary>
        private System.Collections.ObjectModel.ObservableCollection<string> GetUsersCollection()
        {
            if (!(CurrentColumn is PersonOrGroup personOrGroup))
            {
                return null;
            }

            var sites = ListsInfo?.MappedLists.Select(ml => ml.CurrentSite).Where(s => s != null).Distinct().ToList();
            var selector = new System.Collections.Generic.HashSet<string>();

            foreach (var site in sites)
            {
                foreach (var m in site.Members)
                {
                    selector.Add(m.DisplayName);
                }

                // Group names are offered only when the column allows group selection.
                if (personOrGroup.AllowGroupSelection)
                {
                    foreach (var gr in site.Groups)
                    {
                        selector.Add(gr.DisplayName);
                    }
                }
            }

            // Sorted with the default string comparer for a stable display order.
            return new System.Collections.ObjectModel.ObservableCollection<string>(
                selector.OrderBy(name => name));
        }

        /// <summary>
        /// Boolean filters forbid free input, other types allow it, and a Choice column overrides
        /// both with its fill-in or multi-value flags.
        /// </summary>
        private bool IsAllowInputOwnValue()
        {
            var res = FilterType != GeneralDataType.Boolean;
            if (CurrentColumn is Choice ch)
            {
                res = ch.AllowFillIn || ch.AllowMultiValue;
            }

            return res;
        }

        /// <summary>
        /// Only person columns get the people placeholder; all other types get empty text.
        /// </summary>
        private string GetFilterPlaceholderText()
        {
            if (!PersonOrGroup.IsValidColumnType(CurrentColumnInfo.Type))
            {
                return string.Empty;
            }

            return Properties.Resources.SelectPeoplePlaceholder;
        }

        /// <summary>
        /// Returns empty text when no number is set. Integer mode rounds through Convert.ToInt32,
        /// where 2.5 becomes 2 (rounding to even). Percentage mode divides by 100, so 25 becomes
        /// 0.25. Otherwise the column's decimal places, or -1, are used.
        /// </summary>
        private string GetNumberValue()
        {
            var res = string.Empty;

            if (FilterNumberValue != null)
            {
                res = IsIntegerOnly
                    ? NumberBase.DoubleToSPNumber(
                        System.Convert.ToInt32(FilterNumberValue.Value),
                        0)
                    : IsPercentage
                        ? Number.PercentCompleteToSPNumber(FilterNumberValue.Value / 100)
                        : NumberBase.DoubleToSPNumber(
                            FilterNumberValue.Value,
                            (CurrentColumn as NumberBase)?.NumberOfDecimalPlaces ?? -1);
            }

            return res;
        }

        private void FireTemplateHelperChangedEvent()
        {
            // The setter notifies only on change, so passing through null guarantees an event even
            // though the value ends as this again.
            TemplateHelper = null; // need for triggeing events for sure
            TemplateHelper = this;
        }

        /// <summary>
        /// Resets all three value fields, whatever the mode; the comparison and the dynamic-range
        /// flag are left unchanged.
        /// </summary>
        private void ClearValues()
        {
            FilterValue = string.Empty;
            FilterDateTimeValue = null;
            FilterNumberValue = null;
        }
    }
}

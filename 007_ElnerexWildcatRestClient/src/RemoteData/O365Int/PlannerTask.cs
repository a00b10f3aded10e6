using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Elnerex.IO.Utilities;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
	/// <summary>
	/// Data model object for working with a Planner task.
	/// </summary>
	[DataContract]
	public class PlannerTask : BaseItem
	{
		#region MEMBERS
		/// <summary>
		/// Used to store the eTag property for this tags resource.
		/// </summary>
		private string m_taskETag;

		/// <summary>
		/// Used to store the eTag property for this details resource.
		/// </summary>
		private string m_detailsETag;

		/// <summary>
		/// Used to store the title property.
		/// </summary>
		private string m_title;

		/// <summary>
		/// Used to store the description property.
		/// </summary>
		private string m_description;

		/// <summary>
		/// Used to store the appliedCategories property.
		/// </summary>
		private IEnumerable<EmjPlannerCategory> m_appliedCategories;

		/// <summary>
		/// Used to store the assignments property.
		/// </summary>
		private IEnumerable<string> m_assignments;

		/// <summary>
		/// Used to store the check list items property.
		/// </summary>
		private IEnumerable<PlannerCheckItem> m_checkItems;

		/// <summary>
		/// Used to store the plan ID property.
		/// </summary>
		private string m_planId;

		/// <summary>
		/// Used to store the bucket ID property.
		/// </summary>
		private string m_bucketId;

		/// <summary>
		/// Used to store the percent complete property.
		/// </summary>
		private int? m_percentComplete;

		/// <summary>
		/// Used to hold the priority value.
		/// </summary>
		private EmjPlannerPriority? m_priority;

		/// <summary>
		/// Used to store the created date value.
		/// </summary>
		private DateTimeOffset? m_createdDateTime;

		/// <summary>
		/// Used to hold the completed date value.
		/// </summary>
		private DateTimeOffset? m_completedDateTime;

		/// <summary>
		/// Used to store the start date.
		/// </summary>
		private DateTimeOffset? m_startDate;

		/// <summary>
		/// Used to store the due date value.
		/// </summary>
		private DateTimeOffset? m_dueDate;
		#endregion

		#region PROPERTIES
		/// <summary>
		/// Gets or sets the title for this task.
		/// </summary>
		[DataMember(Name = "title")]
		public string Title
		{
			// Plain reference and value checks guard every setter so that a round trip from the
			// service does not flood handlers with events.
			get { return m_title; }
			set
			{
				if (m_title != value)
				{
					m_title = value;
					NotifyPropertyChanged("Title");
				}
			}
		}

		/// <summary>
		/// Gets or sets the description for this task.
		/// </summary>
		[DataMember(Name = "description")]
		public string Description
		{
			get { return m_description; }
			set
			{
				if (m_description != value)
				{
					m_description = value;
					NotifyPropertyChanged("Description");
				}
			}
		}

		/// <summary>
		/// Gets or sets the category for this task.
		/// </summary>
		[DataMember(Name = "appliedCategories")]
		public IEnumerable<EmjPlannerCategory> AppliedCategories
		{
			get { return m_appliedCategories; }
			set
			{
				// Category lists are compared by content, so reloading a task with the same
				// categories is silent.
				if (!EnumerableEqualityUtilities.Equals(m_appliedCategories, value))
				{
					m_appliedCategories = value;
					NotifyPropertyChanged("AppliedCategories");
				}
			}
		}

		/// <summary>
		/// Gets or sets the assigned user/users for this task.
		/// </summary>
		[DataMember(Name = "assignments")]
		public IEnumerable<string> Assignments
		{
			get { return m_assignments; }
			set
			{
				if (!EnumerableEqualityUtilities.Equals(m_assignments, value))
				{
					m_assignments = value;
					NotifyPropertyChanged("Assignments");
				}
			}
		}


		/// <summary>
		/// Gets or sets the plan ID for this task to which this task belongs. 
		/// </summary>
		[DataMember(Name = "planId")]
		public string PlanId
		{
			get { return m_planId; }
			set
			{
				if (m_planId != value)
				{
					m_planId = value;
					NotifyPropertyChanged("PlanId");
				}
			}
		}

		/// <summary>
		/// Gets or sets the bucket Id for this task to which this task is assigned to.
		/// </summary>
		[DataMember(Name = "bucketId")]
		public string BucketId
		{
			get { return m_bucketId; }
			set
			{
				if (m_bucketId != value)
				{
					m_bucketId = value;
					NotifyPropertyChanged("BucketId");
				}
			}
		}

		/// <summary>
		/// Gets or sets the Priority for this task.
		/// </summary>
		[DataMember(Name = "priority")]
		[JsonConverter(typeof(StringEnumConverterWithDefault<EmjPlannerPriority>))]
		public EmjPlannerPriority? Priority
		{
			get { return m_priority; }
			set
			{
				// Unknown priority strings from the service are mapped by the converter to a
				// default instead of throwing.
				if (m_priority != value)
				{
					m_priority = value;
					NotifyPropertyChanged("Priority");
				}
			}
		}


		/// <summary>
		/// Gets or sets the percent complete for this task.
		/// </summary>
		[DataMember(Name = "percentComplete")]
		public int? PercentComplete
		{
			get { return m_percentComplete; }
			set
			{
				// Stored as given; no range check keeps the value within 0 to 100.
				if (m_percentComplete != value)
				{
					m_percentComplete = value;
					NotifyPropertyChanged("PercentComplete");
				}
			}
		}

		/// <summary>
		/// Gets or sets the created date and time for this task.
		/// </summary>
		[DataMember(Name = "createdDateTime")]
		public DateTimeOffset? CreatedDateTime
		{
			get { return m_createdDateTime; }
			set
			{
				if (m_createdDateTime != value)
				{
					m_createdDateTime = value;
					NotifyPropertyChanged("CreatedDateTime");
				}
			}
		}

		/// <summary>
		/// Gets or sets the completed date and time for this task.
		/// </summary>
		[DataMember(Name = "completedDateTime")]
		public DateTimeOffset? CompletedDateTime
		{
			get { return m_completedDateTime; }
			set
			{
				if (m_completedDateTime != value)
				{
					m_completedDateTime = value;
					NotifyPropertyChanged("CompletedDateTime");
				}
			}
		}


		/// <summary>
		/// Gets or sets the start date and time for this task.
		/// </summary>
		[DataMember(Name = "startDateTime")]
		public DateTimeOffset? StartDateTime
		{
			// Serialised as "startDateTime" although the field is named m_startDate.
			get { return m_startDate; }
			set
			{
				if (m_startDate != value)
				{
					m_startDate = value;
					NotifyPropertyChanged("StartDateTime");
				}
			}
		}

		/// <summary>
		/// Gets or sets the due date and time for this task.
		/// </summary>
		[DataMember(Name = "dueDateTime")]
		public DateTimeOffset? DueDateTime
		{
			get { return m_dueDate; }
			set
			{
				if (m_dueDate != value)
				{
					m_dueDate = value;
					NotifyPropertyChanged("DueDateTime");
				}
			}
		}

		/// <summary>
		/// Gets or sets the check list items for this task.
		/// </summary>
		[DataMember(Name = "checkListItems")]
		public IEnumerable<PlannerCheckItem> CheckItems
		{
			// Serialised as "checkListItems"; the property name differs, so renaming either side
			// breaks the mapping.
			get { return m_checkItems; }
			set
			{
				if (!EnumerableEqualityUtilities.Equals(m_checkItems, value))
				{
					m_checkItems = value;
					NotifyPropertyChanged("CheckItems");
				}
			}
		}


		/// <summary>
		/// Gets or sets the eTag for working with this task's resource. For internal use only. 
		/// </summary>
        [IgnoreDataMember]
		internal string TaskETag
		{
			// Kept out of serialisation so the eTag never leaves in the JSON body and must be set
			// separately from response headers.
			get { return m_taskETag; }
			set
			{
				if (m_taskETag != value)
				{
					m_taskETag = value;
                    NotifyPropertyChanged("TaskETag");
                }
			}
		}

		/// <summary>
		/// Gets or sets the eTag for working with this task's details resource. For internal use only. 
		/// </summary>
        [IgnoreDataMember]
		internal string DetailsETag
		{
			// The task and its details use separate eTags, so each must be kept current for its
			// own resource.
			get { return m_detailsETag; }
			set
			{
				if (m_detailsETag != value)
				{
					m_detailsETag = value;
                    NotifyPropertyChanged("DetailsETag");
                }
			}
		}
		#endregion
	}
}

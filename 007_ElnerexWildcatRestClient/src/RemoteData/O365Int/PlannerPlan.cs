using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Elnerex.IO.Utilities;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Data model object for working with a Planner Plan.
    /// </summary>
    [DataContract]
    public class PlannerPlan : BaseItem
    {
        #region MEMBERS
        /// <summary>
        /// Used to store the ispriave property.
        /// </summary>
        private bool m_isPrivate;

        /// <summary>
        /// Used to store the title property.
        /// </summary>
        private string m_title;

        /// <summary>
        /// Used to store the CreatedDateTime property.
        /// </summary>
        private DateTimeOffset? m_createdDateTime;

        /// <summary>
        /// Used to store the CategoryNames property.
        /// </summary>
        private IReadOnlyDictionary<EmjPlannerCategory, string> m_categoryNames;

        /// <summary>
        /// Used to store the SharedWith property.
        /// </summary>
        private IEnumerable<string> m_sharedWith;

        /// <summary>
        /// Used to store the Buckets property.
        /// </summary>
        private IEnumerable<PlannerBucket> m_buckets;

        /// <summary>
        /// Used to store the Containe property.
        /// </summary>
        private PlannerContainer m_container;
        #endregion

        #region PROPERTIES

        /// <summary>
        /// Used to detect if this is a dynamic Plan.
        /// </summary>
        [IgnoreDataMember]
        public bool IsDynamic { get { return PlannerPlanUtilities.IsDynamicPlan(Id); } }

        /// <summary>
        /// Hide plans from view in Planner and Microsoft To-Do.
        /// </summary>
        [DataMember(Name = "private")]
        public bool IsPrivate
        {
            get { return m_isPrivate; }
            set
            {
                // Serialised as "private", not "isPrivate", to match the service field name.
                if (m_isPrivate != value)
                {
                    m_isPrivate = value;
                    NotifyPropertyChanged("IsPrivate");
                }
            }
        }

        /// <summary>
        /// The containing entity of a planner. It can be a Group or a User.
        /// </summary>
        [DataMember(Name = "container")]
        public PlannerContainer Container
        {
            get { return m_container; }
            set
            {
                // Reference comparison: a new container object with the same values still raises
                // the event.
                if (m_container != value)
                {
                    m_container = value;
                    NotifyPropertyChanged("Container");
                }
            }
        }

        /// <summary>
        /// Gets or sets the Title of the Planner Plan. Title of the plan.
        /// </summary>
        [DataMember(Name = "title")]
        public string Title
        {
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
        /// Gets or sets the CreatedDateTime of the Planner Plan. Date and time at which the plan is created. The Timestamp type represents date and time information using ISO 8601 format and is always in UTC time. For example, midnight UTC on Jan 1, 2014 is 2014-01-01T00:00:00Z.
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
        /// Gets or sets the CategoryName of the base item.
        /// </summary>
        [DataMember(Name = "categoryNames")]
        public IReadOnlyDictionary<EmjPlannerCategory, string> CategoryNames
        {
            // May be null when the service sends no category names; callers must check before
            // indexing.
            get { return m_categoryNames; }
            set
            {
                // Collections are compared through EnumerableEqualityUtilities rather than by
                // reference, so assigning a new dictionary with equal content raises no event.
                if (!EnumerableEqualityUtilities.Equals(m_categoryNames, value))
                {
                    m_categoryNames = value;
                    NotifyPropertyChanged("CategoryNames");
                }
            }
        }

        /// <summary>
        /// Gets or sets the SharedWith of the base item.
        /// </summary>
    
        [DataMember(Name = "sharedWith")]
        public IEnumerable<string> SharedWith
        {
            get { return m_sharedWith; }
            set
            {
                // The same content in a new list does not count as a change, so redundant
                // notifications are avoided.
                if (!EnumerableEqualityUtilities.Equals(m_sharedWith, value))
                {
                    m_sharedWith = value;
                    NotifyPropertyChanged("SharedWith");
                }
            }
        }


        /// <summary>
        /// Buckets are serialised with the plan under the name "buckets", so a plan read back
        /// carries its buckets.
        /// </summary>
        [DataMember(Name = "buckets")]
        public IEnumerable<PlannerBucket> Buckets
        {
            get { return m_buckets; }
            set
            {
                // Equality by content; replacing the list with an equal one keeps the old
                // instance.
                if (!EnumerableEqualityUtilities.Equals(m_buckets, value))
                {
                    m_buckets = value;
                    NotifyPropertyChanged("Buckets");
                }
            }
        }
        #endregion
    }
}

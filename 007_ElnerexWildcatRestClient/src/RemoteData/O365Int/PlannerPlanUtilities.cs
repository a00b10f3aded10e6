/*
 * Classifies plan ID strings against a fixed set of special IDs that share one prefix.
 * IsDynamicPlan tests only the prefix, while each other method matches one exact ID.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal static class PlannerPlanUtilities
    {
        #region CONSTANTS
        internal static readonly string c_dynamicPlanMyTasksId = "~\\0";
        internal static readonly string c_dynamicPlanAssignedToMeId = "~\\1";
        internal static readonly string c_dynamicPlanImportantId = "~\\priority";
        internal static readonly string c_dynamicPlanPlannedId = "~\\planned";
        /// <summary>
        /// The verbatim string equals the regular literal "~\\", so each of the four IDs above
        /// starts with it and passes IsDynamicPlan.
        /// </summary>
        internal const string c_dynamicPlanPrefix = @"~\";
        #endregion

        #region METHODS
        internal static bool IsDynamicPlan(string planId)
        {
            // A null planId throws here.
            return planId.StartsWith(c_dynamicPlanPrefix);
        }

        internal static bool IsMyTasksPlan(string planId)
        {
            // Exact, case-sensitive match; a null planId returns false rather than throwing.
            return planId == c_dynamicPlanMyTasksId;
        }

        internal static bool IsAssignedToMePlan(string planId)
        {
            return planId == c_dynamicPlanAssignedToMeId;
        }

        internal static bool IsImportantPlan(string planId)
        {
            return planId == c_dynamicPlanImportantId;
        }

        internal static bool IsPlannedPlan(string planId)
        {
            return planId == c_dynamicPlanPlannedId;
        }
        #endregion
    }
}

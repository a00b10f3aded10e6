using Elnerex.Wildcat.RestClient.RemoteFiles;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Extension methods for the plan task service which simplify common lookups.
    /// </summary>
    internal static class PlannerPlanExtension
    {
        /// <summary>
        /// Used to check whether the owner of teh plan is owned by this object.
        /// </summary>
        /// <param name="plan"></param>
        /// <param name="ownerId"></param>
        /// <returns></returns>
        internal static bool IsOwnedBy(this PlannerPlan plan, string ownerId)
        {
            // A plan with no container gives null here, so it counts as owned only when ownerId is
            // also null.
            return (plan.Container?.ContainerId == ownerId);
        }

        /// <summary>
        /// Used to check whether the owner of teh plan is owned by this object.
        /// </summary>
        /// <param name="plan"></param>
        /// <param name="owner"></param>
        /// <returns></returns>
        internal static bool IsOwnedBy(this PlannerPlan plan, RemoteBase owner)
        {
            // Throws when owner is null, since its Id is read without a check.
            return plan.IsOwnedBy(owner.Id);
        }

    }
}

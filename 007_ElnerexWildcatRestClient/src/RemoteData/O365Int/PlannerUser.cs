using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Data model object for working with a Planner user.
    /// </summary>
    [DataContract]
    public class PlannerUser : BaseUser
    {
    }
}

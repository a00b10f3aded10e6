using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Data model object for working with a Planner Preview task object.
    /// </summary>
    [DataContract]
    public class PlannerPreviewTask : BaseItem
    {
    }
}

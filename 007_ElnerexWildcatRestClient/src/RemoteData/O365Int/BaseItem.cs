using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Class for remote data item.
    /// </summary>
    [DataContract]
    public class BaseItem : RemoteDataItem
    {
    }
}

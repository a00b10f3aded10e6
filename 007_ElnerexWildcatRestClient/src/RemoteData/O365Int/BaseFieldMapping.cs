/*
 * Data-contract type that adds nothing to RemoteDataFieldMapping.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseFieldMapping : RemoteDataFieldMapping
    {
    }
}

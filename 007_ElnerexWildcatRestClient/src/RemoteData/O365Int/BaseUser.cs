/*
 * A serializable user type adding no members to BaseDirectoryObject.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
  [DataContract]
  public class BaseUser : BaseDirectoryObject
  {
    public BaseUser()
    {
    }
  }
}

using System;

namespace Elnerex.Wildcat.RestClient.RemoteSocket
{
  /// <summary>
  /// The connection could not be made; the message is the server's error, if it sent one.
  /// </summary>
  public class RemoteSocketClientException : Exception
  {
    public RemoteSocketClientException(string message) : base(message)
    {
    }
  }
}

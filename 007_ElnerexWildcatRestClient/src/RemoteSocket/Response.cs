/*
 * Carries a socket event name and its raw payload bytes; a null payload becomes empty memory and a
 * null name becomes an empty string.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteSocket
{
  public class Response
  {
    public Response(ReadOnlyMemory<byte>? value, string eventName = default(string))
    {
      Value = value ?? default(ReadOnlyMemory<byte>);
      EventName = eventName ?? string.Empty;
    }

    public string EventName { get; }

    public ReadOnlyMemory<byte> Value { get; }
  }
}

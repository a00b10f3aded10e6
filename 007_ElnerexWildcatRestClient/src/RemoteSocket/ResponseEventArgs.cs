using System;
using System.Text;
using System.Text.Json;

namespace Elnerex.Wildcat.RestClient.RemoteSocket
{
  /// <summary>
  /// An event the server sent: its name and first argument.
  /// </summary>
  public class ResponseEventArgs : EventArgs
  {
    public ResponseEventArgs(Response response)
    {
      Response = response;
    }

    public Response Response { get; }
  }

  internal static class JsonElementExtensions
  {
    /// <summary>
    /// The UTF-8 bytes of the value: a string's text, or the JSON text of any other value.
    /// </summary>
    internal static ReadOnlyMemory<byte> GetUtf8Memory(this JsonElement element)
    {
      return Encoding.UTF8.GetBytes(element.ValueKind == JsonValueKind.String ? element.GetString() : element.GetRawText());
    }
  }
}

using System.Collections.Generic;
using System.Text;
using System.Text.Json;
using Elnerex.Wildcat.RestClient.Utils;
using SocketIOClient.JsonSerializer;

namespace Elnerex.Wildcat.RestClient.RemoteSocket
{
  /// <summary>
  /// Writes the emitted arguments as one JSON array. A string argument is JSON text already (as
  /// EmitAsync takes it) and goes in as it is; other values are serialized.
  /// </summary>
  internal class RemoteSocketClientJsonSerializer : IJsonSerializer
  {
    public JsonSerializeResult Serialize(object[] data)
    {
      var buffer = new HeapArrayBufferWriter<byte>();
      using (var writer = new Utf8JsonWriter(buffer))
      {
        writer.WriteStartArray();
        foreach (var item in data ?? new object[0])
        {
          if (item is string json)
          {
            writer.WriteRawValue(json);
          }
          else
          {
            JsonSerializer.Serialize(writer, item, item?.GetType() ?? typeof(object));
          }
        }
        writer.WriteEndArray();
      }
      return new JsonSerializeResult { Json = Encoding.UTF8.GetString(buffer.WrittenSpan.ToArray()), Bytes = new List<byte[]>() };
    }

    public T Deserialize<T>(string json)
    {
      return JsonSerializer.Deserialize<T>(json);
    }

    public T Deserialize<T>(string json, IList<byte[]> incomingBytes)
    {
      return JsonSerializer.Deserialize<T>(json);
    }
  }
}

using System;
using System.IO;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// Saves an import layout as a JSON preset and reads it back; the column types are written by
    /// name, and the read converters build each column's own class from its "Type".
    /// </summary>
    internal static class ImportPresetSerializer
    {
        internal static void Save(ImportLayout layout, string path)
        {
            File.WriteAllText(path, JsonConvert.SerializeObject(layout, Formatting.Indented));
        }

        internal static ImportLayout Load(string path)
        {
            var settings = new JsonSerializerSettings();
            settings.Converters.Add(new DataColumnReadConverter());
            settings.Converters.Add(new LevelReadConverter());
            return JsonConvert.DeserializeObject<ImportLayout>(File.ReadAllText(path), settings);
        }

        /// <summary>
        /// Reads an ImportLayout.DataColumn (abstract) as the column class of its "Type".
        /// </summary>
        internal class DataColumnReadConverter : JsonConverter
        {
            public override bool CanWrite => false;

            public override bool CanConvert(Type objectType)
            {
                return objectType == typeof(ImportLayout.DataColumn);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                if (reader.TokenType == JsonToken.Null)
                {
                    return null;
                }
                JObject json = JObject.Load(reader);
                var type = (ImportColumnType)Enum.Parse(typeof(ImportColumnType), (string)json["Type"]);
                ImportLayout.DataColumn column = ImportLayout.BuildDataColumn(type);
                serializer.Populate(json.CreateReader(), column);
                return column;
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Reads an ImportLayout.Level, its data columns through the serializer's converters.
        /// </summary>
        internal class LevelReadConverter : JsonConverter
        {
            public override bool CanWrite => false;

            public override bool CanConvert(Type objectType)
            {
                return objectType == typeof(ImportLayout.Level);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                if (reader.TokenType == JsonToken.Null)
                {
                    return null;
                }
                var level = new ImportLayout.Level();
                serializer.Populate(reader, level);
                return level;
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }
        }
    }
}

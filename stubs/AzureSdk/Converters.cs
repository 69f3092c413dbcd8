// Stand-in helpers: JSON shapes the Hyak-era models expose differently from the wire.
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AzureSdkStandIn
{
    /// <summary>A JSON object kept as its text (Hyak models hold parameters/outputs as strings).</summary>
    internal sealed class RawJsonStringConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) { return objectType == typeof(string); }
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JToken token = JToken.ReadFrom(reader);
            return token.Type == JTokenType.Null ? null : token.Type == JTokenType.String ? (string)token : token.ToString(Formatting.Indented);
        }
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) { writer.WriteRawValue((string)value); }
    }
}

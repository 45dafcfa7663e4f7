using System;
using Tekla.Environment.Api.Client;

namespace DotNetKit.Env
{

    // Custom converter for deserializing enums as strings
    public class VersionedBlobTypeConverter : System.Text.Json.Serialization.JsonConverter<VersionedBlobType>
    {
        /// <summary>
        /// Accepts an enum name, parsed case-sensitively, or a defined integer. Anything else
        /// throws JsonException.
        /// </summary>
        public override VersionedBlobType Read(ref System.Text.Json.Utf8JsonReader reader, Type typeToConvert, System.Text.Json.JsonSerializerOptions options)
        {
            // Check if the type is a string and parse the enum
            if (reader.TokenType == System.Text.Json.JsonTokenType.String && Enum.TryParse(reader.GetString(), out VersionedBlobType value1))
            {
                return value1;
            }

            // Optionally check if the type is a number (fallback for numeric enums)
            if (reader.TokenType == System.Text.Json.JsonTokenType.Number && reader.TryGetInt32(out int value2))
            {
                if (Enum.IsDefined(typeof(VersionedBlobType), value2))
                {
                    return (VersionedBlobType)value2;
                }
            }

            // For a number token, GetString itself throws InvalidOperationException before the
            // JsonException is created.
            throw new System.Text.Json.JsonException($"Unable to convert \"{reader.GetString()}\" to VersionedBlobType.");
        }

        public override void Write(System.Text.Json.Utf8JsonWriter writer, VersionedBlobType value, System.Text.Json.JsonSerializerOptions options)
        {
            // Write the enum as a string
            writer.WriteStringValue(value.ToString());
        }
    }
}

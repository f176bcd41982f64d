/*
 * Reads a JSON value into a nullable Boolean and writes it back as a JSON boolean or null.
 * ReadJson checks the token type in turn: null, boolean, integer, then string. It returns on the
 * first case that matches. Anything else, and any string outside the known set, is loaded and
 * reported in an exception.
 */
using System;
using System.Globalization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CalmeFen.POS.Model
{
    internal sealed class LegacyNullableBooleanJsonConverter : JsonConverter<Boolean?>
    {
        public override Boolean? ReadJson(
            JsonReader reader,
            Type objectType,
            Boolean? existingValue,
            Boolean hasExistingValue,
            JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null)
                return null;

            if (reader.TokenType == JsonToken.Boolean)
                return (Boolean)reader.Value;

            // Any non-zero integer gives true, so 2 and -1 both give true and 0 gives false.
            if (reader.TokenType == JsonToken.Integer)
                return Convert.ToInt64(reader.Value, CultureInfo.InvariantCulture) != 0;

            if (reader.TokenType == JsonToken.String)
            {
                var raw = ((String)reader.Value)?.Trim();
                if (String.IsNullOrEmpty(raw))
                    return null;

                // Matching happens after trimming and upper-casing, so " si " and "Yes" both give
                // true. An unknown string such as "maybe" leaves the switch and reaches the throw
                // below.
                switch (raw.ToUpperInvariant())
                {
                    case "SI":
                    case "YES":
                    case "TRUE":
                    case "1":
                    case "S":
                    case "T":
                    case "Y":
                        return true;
                    case "NO":
                    case "FALSE":
                    case "0":
                    case "F":
                    case "N":
                        return false;
                }
            }

            // Loading the remaining token puts its text into the exception message.
            var token = JToken.Load(reader);
            throw new JsonSerializationException(
                $"Could not convert value '{token}' to nullable boolean.");
        }

        /// <summary>
        /// Always writes a real JSON boolean, never one of the accepted strings.
        /// </summary>
        public override void WriteJson(JsonWriter writer, Boolean? value, JsonSerializer serializer)
        {
            if (value.HasValue)
                writer.WriteValue(value.Value);
            else
                writer.WriteNull();
        }
    }
}

/*
 * Wraps Json.NET with compact default serialization settings and a contract resolver that leaves
 * out properties carrying no information. The resolver drops false booleans, blank strings and
 * empty collections, which NullValueHandling and DefaultValueHandling alone do not fully cover.
 * Deserialization uses Json.NET's own defaults, not these settings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace CalmeFen.Libs
{
    public static class JSonUtils
    {
        /// <summary>
        /// Shared by every SerializeObject call that does not pass its own settings; for example, {
        /// Flag = false, Name = " ", Tags = [] } serializes to "{}".
        /// </summary>
        private static JsonSerializerSettings defaultSettings = new JsonSerializerSettings()
        {
            NullValueHandling = NullValueHandling.Ignore,
            DefaultValueHandling = DefaultValueHandling.Ignore,
            ContractResolver = new SkipDefaultPropertyValuesContractResolver(),
            DateTimeZoneHandling = DateTimeZoneHandling.Local,
        };

        /// <summary>
        /// Null or empty input returns default(T) instead of throwing, so a reference type gets
        /// null and an int gets 0.
        /// </summary>
        public static T DeserializeObject<T>(string json)
        {
            if (string.IsNullOrEmpty(json))
            {
                return default(T);
            }
            else
            {
                return JsonConvert.DeserializeObject<T>(json);
            }
            
        }


        public static string SerializeObject(object o, bool prettyFormat = false)
        {
            return SerializeObject(o, defaultSettings, prettyFormat);
        }


        /// <summary>
        /// Explicit settings fully replace the defaults, so the skipping rules apply only if the
        /// caller's settings include them.
        /// </summary>
        public static string SerializeObject(object o, JsonSerializerSettings settings, bool prettyFormat = false)
        {
            Formatting formatting = prettyFormat ? Formatting.Indented : Formatting.None;
            return JsonConvert.SerializeObject(o, formatting, settings);
        }

        /// <summary>
        /// Without a target type, Json.NET returns its token types, such as a JObject for an
        /// object.
        /// </summary>
        public static object DeserializeObject(string json)
        {
            return JsonConvert.DeserializeObject(json);
        }

        /// <summary>
        /// Extends default skipping to blank strings and empty collections, and covers fields as
        /// well as properties.
        /// </summary>
        internal class SkipDefaultPropertyValuesContractResolver : DefaultContractResolver
        {
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                JsonProperty prop = base.CreateProperty(member, memberSerialization);
                PropertyInfo memberProp = member as PropertyInfo;
                FieldInfo memberField = member as FieldInfo;
                // Check for bool props
                bool isBoolAssignable = typeof(bool).IsAssignableFrom(prop.PropertyType);
                // Check for string props
                bool isStringAssignable = typeof(string).IsAssignableFrom(prop.PropertyType);
                // Check for collections
                bool isCollectionAssignable = typeof(ICollection).IsAssignableFrom(prop.PropertyType);
                // Only the declared type is checked, so a property typed object that holds a bool
                // or string is always written.
                if (isBoolAssignable ||
                    isStringAssignable ||
                    isCollectionAssignable)
                {

                    // Prepare the skip delegate after getting correct PropertyInfo
                    prop.ShouldSerialize = delegate (object obj)
                    {
                        // The value is read again at each serialization, so the decision follows
                        // the object's current state.
                        object memberValue = (memberProp != null ? memberProp.GetValue((object)obj, null)
                                : (memberField != null ? memberField.GetValue((object)obj) : null));

                        if (memberValue is bool)
                        {
                            return (bool)memberValue;
                        }
                        else if (memberValue is string)
                        {
                            return !string.IsNullOrWhiteSpace((string)memberValue);
                        }
                        else if (memberValue is ICollection)
                        {
                            return ((ICollection)memberValue).Count > 0;
                        }

                        // Null values get here and are kept by this delegate;
                        // NullValueHandling.Ignore in the default settings then leaves them out.
                        return true;
                    };
                }
                return prop;
            }
        }
    }
}

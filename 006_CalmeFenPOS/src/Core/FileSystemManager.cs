/*
 * Keeps JSON values in per-schema cache files under the "cache" folder of the context root. When
 * the static encripted flag is set, the text passes through Criptography. Saving serializes
 * indented JSON, encrypts it and writes the file. Reading loads the text, decrypts it unless
 * plainText is set, and deserializes it. Both paths get the file name from GetCacheFileName, which
 * also creates the folder, so the flag must match between writing and reading.
 */
using System;
using CalmeFen.Interfaces;
using System.IO;
using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Libs.Security;

namespace CalmeFen.POS.Core
{
    public class FileSystemManager
    {
        /// <summary>
        /// This is process-wide: a file written under one setting does not read back correctly
        /// under the other.
        /// </summary>
        public static bool encripted { get; set; }
        /// <summary>
        /// Returns false with a default value when the file is missing or does not deserialize. A
        /// decryption failure is only logged, and the raw text is then tried as JSON.
        /// </summary>
        public static bool TryGetFileCache<T>(string key, out T value, IContext context, bool plainText = false)
        {
            bool resultado;
            string fileName = GetCacheFileName(key, context);
            Log.wl("[TryGetFileCache]fileName:" + fileName + ";key:" + key, 0, context);
            if (File.Exists(fileName))
            {
                String json = FileUtils.ReadTextFile(fileName, null);
                if (!plainText)
                    try
                    {
                        if (encripted)
                            json = Criptography.DesEncriptar(json);
                    }
                    catch (Exception ex)
                    {
                        Log.wl("No es plaintext y no se pudo desencriptar", ex, context, 0);
                    }
                try
                {
                    value = JSonUtils.DeserializeObject<T>(json);
                    resultado = true;
                }
                catch (Exception ex)
                {
                    Log.wl("Application.TryGetFileCache", ex, context, 0);
                    value = default(T);
                    resultado = false;
                }
            }
            else
            {
                Log.wl("DBG-Application.TryGetFileCache-No existe archivo", 0, context);
                value = default(T);
                return false;
            }

            return resultado;
        }

        /// <summary>
        /// For example, schema "main" and key "lock" give &lt;root&gt;\cache\main_lock.cache.
        /// </summary>
        public static string GetCacheFileName(string key, IContext context)
        {
            String rootUri = context.MapPath("");
            if (!System.IO.Directory.Exists(Path.Combine(rootUri, "cache")))
                System.IO.Directory.CreateDirectory(Path.Combine(rootUri, "cache"));

            return Path.Combine(rootUri, "cache", context.schemaName + "_" + key + ".cache");
        }

        public static void SaveLocalFileCache(string key, object value, IContext context)
        {
            string fileName = GetCacheFileName(key, context);
            Formatting format = Formatting.None;

            // The initial None value is always overwritten, so cache files are written indented.
            format = Formatting.Indented;
            var jsonMobile = JsonConvert.SerializeObject(value, format);
            if (encripted)
                jsonMobile = Criptography.Encriptar(jsonMobile);

            FileUtils.CreateTextFile(fileName, jsonMobile, null);
        }
    }
}

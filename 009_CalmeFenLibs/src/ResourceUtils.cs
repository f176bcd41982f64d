/*
 * Reads resources embedded in an assembly, finding each by the end of its manifest name rather
 * than by full name. GetStream does the lookup; GetString and GetByteArray read the stream it
 * returns, and the single-argument overloads search the assembly that called them.
 */
using System;
using System.Text;

using System.Reflection;
using System.IO;
using System.Linq;

using CalmeFen.Libs;
using Newtonsoft.Json;
using CalmeFen.Interfaces;

namespace CalmeFen.Libs
{
    public static  class ResourceUtils
    {
        public static Stream GetStream(Assembly asm, string resourceName)
        {
            // Matches on "." + name, so "logo.png" finds "App.Assets.logo.png"; when several names
            // share the ending, the first in manifest order wins.
            var name = asm.GetManifestResourceNames().Where(rn => rn.EndsWith("." + resourceName)).FirstOrDefault();

            if (name is null) {
                throw new Exception(@"Resource " + resourceName + @" not found");
            }
            Stream stream = asm.GetManifestResourceStream(name);
            return stream;
        }

        public static string GetString(Assembly asm, string resourceName, Encoding encoding = null)
        {
            StreamReader reader;
            if (encoding != null) {
                reader = new StreamReader(GetStream(asm, resourceName), encoding);
            }else {
                reader = new StreamReader(GetStream(asm, resourceName));
            }
            return reader.ReadToEnd();
        }

        public static byte[] GetByteArray(string resourceName)
        {
            // GetCallingAssembly here gives the assembly that called GetByteArray, and the whole
            // stream is read using its Length.
            var stream = GetStream(Assembly.GetCallingAssembly(), resourceName);
            byte[] buffer;
            using (BinaryReader br = new BinaryReader(stream)) {
                buffer = br.ReadBytes((int)stream.Length);
            }
            return buffer;
        }

        public static string GetString(string resourceName)
        {
            return GetString(Assembly.GetCallingAssembly(), resourceName);
        }

        public static Stream GetStream(string resourceName)
        {
            return GetStream(Assembly.GetCallingAssembly(), resourceName);
        }

    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Core.Services
{
    /// <summary>
    /// Resuelve la imagen de un artículo: la foto es la columna FOTO_1 del registro MATE,
    /// y el binario se baja bajo demanda con el endpoint MATERIAL/file y se cachea en
    /// disco por FotoId.
    ///
    /// La relación artículo→FotoId se obtiene con un sweep liviano (MATERIAL/query) que
    /// trae solo id, FOTO_1 y AUDI_FECHA_MODIF, y se guarda en la caché local de archivos
    /// (FileSystemManager). Si cambia el FotoId, la imagen del artículo se vuelve a bajar.
    /// </summary>
    public class ArticleImageService
    {
        // v2: ids = FOTO_1 de MATE.
        public const string K_CACHE_KEY = "material_fotos_v2";
        /// <summary>
        /// Column name sent in the query; the reply key may carry this prefix, which is why
        /// ExtractFotoId matches by suffix.
        /// </summary>
        public const string K_COLUMNA_FOTO = "MATE_FOTO_1";
        // La respuesta liviana solo trae 3 columnas chicas, así que pageSize grande es barato.
        private const int K_PAGE_SIZE = 1000;

        /// <summary>
        /// Mapa MATE_ID → Foto1Id (null = sin foto) + fecha de corte del último sweep.
        /// </summary>
        public class FotoMap
        {
            /// <summary>Corte incremental: AUDI_FECHA_MODIF máxima vista en el último sweep (-1s).</summary>
            public string LastSweepUtc { get; set; }
            /// <summary>MATE_ID → FOTO_1 del artículo (null = sin foto).</summary>
            public Dictionary<long, long?> Fotos { get; set; } = new Dictionary<long, long?>();
        }

        private class QueryResponse
        {
            public List<Dictionary<string, object>> data { get; set; }
            public int total { get; set; }
        }

        /// <summary>
        /// Guards both replacing the map and changing its Fotos dictionary, since the sweep runs on
        /// a background task while readers call GetFotoId.
        /// </summary>
        static readonly object mapLock = new object();
        static FotoMap map;

        /// <summary>Descarta el mapa en memoria: la próxima lectura rehidrata desde la caché local.</summary>
        public static void Reset()
        {
            lock (mapLock)
            {
                map = null;
            }
        }

        /// <summary>Devuelve el mapa, rehidratándolo una sola vez desde la caché local.</summary>
        public static FotoMap GetMap(IContext context)
        {
            lock (mapLock)
            {
                if (map == null)
                    map = LoadMap(context);

                return map;
            }
        }

        public static FotoMap LoadMap(IContext context)
        {
            FotoMap stored;
            // A cache entry that reads back as null counts as missing, and a null Fotos is
            // replaced with an empty dictionary so callers never get null.
            if (FileSystemManager.TryGetFileCache<FotoMap>(K_CACHE_KEY, out stored, context) && stored != null)
            {
                if (stored.Fotos == null)
                    stored.Fotos = new Dictionary<long, long?>();

                return stored;
            }
            return new FotoMap();
        }

        public static void SaveMap(FotoMap m, IContext context)
        {
            FileSystemManager.SaveLocalFileCache(K_CACHE_KEY, m, context);
        }

        /// <summary>
        /// Sweep liviano (MATERIAL/query). Sin corte previo trae TODOS los artículos;
        /// con corte trae solo los modificados desde entonces. Recorre todas las páginas
        /// y guarda MATE_ID → FOTO_1, persistiendo el corte recién al final (si falla a
        /// mitad de camino, el próximo sweep reintenta entero). Devuelve cuántos artículos
        /// informó. Es síncrono: correr desde un task de fondo.
        /// </summary>
        public static int SweepFotoIds(ClientConfiguration clientConfiguration, IContext context)
        {
            try
            {
                // Rows are written straight into the shared map, so readers see new ids before the
                // cut-off is saved.
                var m = GetMap(context);
                var page = 1;
                var actualizados = 0;
                DateTime? maxModif = null;

                while (true)
                {
                    var body = BuildQueryBody(page, m.LastSweepUtc);

                    HTTPUtils.CallRPCResponse respuesta = ServerConnectionManager.CallAuthenticatedRPC(
                        "/api/public/MATERIAL/query?schemaId=" + clientConfiguration.SchemaId,
                        body, "POST", clientConfiguration, context);

                    // An empty reply ends the loop as if there were no more pages; rows from
                    // earlier pages stay in memory but are saved only if a date was seen.
                    var json = respuesta?.content as string;
                    if (string.IsNullOrEmpty(json))
                        break;

                    var res = JSonUtils.DeserializeObject<QueryResponse>(json);
                    if (res?.data == null || res.data.Count == 0)
                        break;

                    lock (mapLock)
                    {
                        foreach (var row in res.data)
                        {
                            var id = ExtractLong(row, "id");
                            if (id == null) continue;

                            // A null FotoId is stored on purpose, so an article whose photo was
                            // removed records "no photo" instead of keeping its old id.
                            m.Fotos[id.Value] = ExtractFotoId(row);
                            actualizados++;

                            var modif = ExtractDateTime(row, "AUDI_FECHA_MODIF");
                            if (modif != null && (maxModif == null || modif > maxModif))
                                maxModif = modif;
                        }
                    }

                    // A page shorter than K_PAGE_SIZE is the last one; exactly 1000 rows on the
                    // final page costs one more empty request.
                    if (res.data.Count < K_PAGE_SIZE)
                        break;

                    page++;
                }

                // With no dates in the reply the cut-off and file cache stay unchanged, so the
                // next sweep repeats the same filter.
                if (maxModif != null)
                {
                    // Moving back one second makes a strict ">" filter still include rows stamped
                    // in that same second; e.g. a maximum of 10:00:05 is stored as "... 10:00:04".
                    // Rows seen again are simply overwritten.
                    m.LastSweepUtc = maxModif.Value.AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss");
                    SaveMap(m, context);
                }

                Log.wl("[ArticleImageService] Sweep de fotos: " + actualizados + " artículos actualizados (corte=" + m.LastSweepUtc + ")", 0, context, false);
                return actualizados;
            }
            catch (Exception ex)
            {
                // Any failure returns 0, the same as a sweep that found no changes.
                Log.wl("[ArticleImageService] Error en sweep de fotos", ex, context, 0);
                return 0;
            }
        }

        /// <summary>AUDI_FECHA_MODIF puede venir como DateTime ya parseado o como string.</summary>
        public static DateTime? ExtractDateTime(Dictionary<string, object> row, string key)
        {
            if (row == null || !row.ContainsKey(key) || row[key] == null) return null;
            if (row[key] is DateTime dt) return dt;
            // Parsing uses the current culture.
            return DateTime.TryParse(row[key].ToString(), out var parsed) ? parsed : (DateTime?)null;
        }

        private static object BuildQueryBody(int page, string lastSweepUtc)
        {
            var body = new Dictionary<string, object>
            {
                { "page", page },
                { "pageSize", K_PAGE_SIZE },
                { "columns", new List<Dictionary<string, object>>
                    {
                        new Dictionary<string, object> { { "field", "id" } },
                        new Dictionary<string, object> { { "field", K_COLUMNA_FOTO } },
                        new Dictionary<string, object> { { "field", "AUDI_FECHA_MODIF" } }
                    }
                }
            };

            // Filtro incremental por AUDI_FECHA_MODIF, con el corte formateado "yyyy-MM-dd HH:mm:ss".
            if (!string.IsNullOrEmpty(lastSweepUtc))
            {
                body["filters"] = new List<Dictionary<string, object>>
                {
                    new Dictionary<string, object>
                    {
                        { "columnName", "AUDI_FECHA_MODIF" },
                        { "operator", ">" },
                        { "value", lastSweepUtc }
                    }
                };
            }

            return body;
        }

        /// <summary>Valor de la fila parseado a long; null si falta o no es numérico.</summary>
        public static long? ExtractLong(Dictionary<string, object> row, string key)
        {
            // Values are parsed through ToString, so numbers stored as strings or as other numeric
            // types both work; decimals and text give null.
            if (row == null || !row.ContainsKey(key) || row[key] == null) return null;
            return long.TryParse(row[key].ToString(), out var val) ? val : (long?)null;
        }

        /// <summary>FotoId vigente de un artículo (FOTO_1), o null si no tiene.</summary>
        public static long? GetFotoId(long mateId, IContext context)
        {
            var m = GetMap(context);
            // GetMap releases the lock before this one is taken; the map it returned may be
            // replaced by Reset in between, and this reads that returned map.
            lock (mapLock)
            {
                if (m.Fotos.TryGetValue(mateId, out var fotoId))
                    return fotoId;
                return null;
            }
        }

        public static string GetImageCacheFolder(IContext context)
        {
            var folder = context.MapPath("imgcache");
            if (!Directory.Exists(folder))
                Directory.CreateDirectory(folder);
            return folder;
        }

        /// <summary>
        /// Ruta local de la imagen del artículo desde caché disco; la descarga una sola vez
        /// por FotoId. Null si no tiene foto o la descarga falla.
        /// Caro si no está cacheada: llamar desde Task.Run.
        /// </summary>
        public static string TryGetImagePath(long mateId, ClientConfiguration clientConfiguration, IContext context)
        {
            try
            {
                var fotoId = GetFotoId(mateId, context);
                if (fotoId == null) return null;

                // The file name comes from FotoId, not the article id, so articles sharing a photo
                // share one file, and a new FotoId downloads again.
                var path = Path.Combine(GetImageCacheFolder(context), fotoId + ".img");
                // A file that exists is trusted without any check, so a partial write would be
                // served as it is.
                if (File.Exists(path)) return path;

                var bytes = ServerConnectionManager.DownloadAuthenticatedBinary(
                    "/api/public/MATERIAL/file?attributeName=FOTO_1&instanceId=" + mateId + "&schemaId=" + clientConfiguration.SchemaId,
                    clientConfiguration);
                if (bytes == null || bytes.Length == 0) return null;
                // A reply starting with '{' or '<' is treated as an error body and not cached, so
                // the download is retried on the next call.
                if (bytes[0] == '{' || bytes[0] == '<') return null; // JSON u otro no-imagen

                File.WriteAllBytes(path, bytes);
                return path;
            }
            catch (Exception ex)
            {
                Log.wl("[ArticleImageService] Error bajando imagen de MATE_ID=" + mateId, ex, context, 0);
                return null;
            }
        }

        /// <summary>FOTO_1 de un registro liviano (la clave puede venir con prefijo); null si está vacía.</summary>
        public static long? ExtractFotoId(Dictionary<string, object> row)
        {
            if (row == null) return null;
            // Takes the first key ending in FOTO_1, ignoring case, so both "FOTO_1" and
            // "MATE_FOTO_1" match.
            var key = row.Keys.FirstOrDefault(k => k != null && k.EndsWith("FOTO_1", StringComparison.OrdinalIgnoreCase));
            return key == null ? (long?)null : ExtractLong(row, key);
        }
    }
}

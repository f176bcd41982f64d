/*
 * Holds the shared run-time context, reached elsewhere as Context.Instance. It maps relative paths
 * against a root folder and lazily supplies the schema id and the SucursalId. The schema id falls
 * back to ClientConfiguration.Instance.SchemaId while its field is zero. SucursalId is resolved
 * once through RepPuntoVenta, using the configured PuntoDeVentaId, and then cached. schemaName and
 * operationId return fixed values ("POS" and "1").
 */
using System;
using System.Collections.Generic;
using CalmeFen.Libs;
using System.IO;
using CalmeFen.Interfaces;
using CalmeFen.POS.Model;
using CalmeFen.POS.Core;

namespace CalmeFen.POS
{
    public class Context : SingletonPOS<Context>, IContext
    {
        /// <summary>
        /// Base folder for MapPath; only instances built with the path constructor have one, since
        /// the parameterless constructor leaves it null.
        /// </summary>
        private string _rootPath;
        /// <summary>
        /// Zero means not loaded yet; the schemaId getter fills it from ClientConfiguration on
        /// first read.
        /// </summary>
        private long _schemaId;
        /// <summary>
        /// Null until SucursalId first resolves it; later reads return this cached value without
        /// another repository lookup.
        /// </summary>
        private long? _sucursalId;
        public Context() { }

        public Context(string rootPath)
        {
            this._rootPath = rootPath;
        }

        public string login {  get; set; }
        public string schemaName
        {
            get
            {
                return "POS";
            }

            set
            {
                throw new NotImplementedException();
            }
        }

        public int minLogLevelOutput { get; set; }

        public long schemaId
        {
            get
            {
                // Zero is treated as unset, so assigning 0 through the setter makes the next read
                // reload the configured id.
                if (this._schemaId == 0)
                    this._schemaId = ClientConfiguration.Instance.SchemaId;

                return this._schemaId;
            }

            set
            {
                this._schemaId = value;
            }
        }

        public string operationId
        {
            get
            {
                return "1";
            }

            set
            {
                throw new NotImplementedException();
            }
        }

        public string schemaDatabaseName { get; set; }

        /// <summary>
        /// p must be non-null, because StartsWith is called on it directly.
        /// </summary>
        public string MapPath(string p)
        {
            // The leading slash is dropped because Path.Combine would treat "/x" as rooted and
            // ignore the root path. For example, "/img/a.png" becomes root/img/a.png.
            if (p.StartsWith("/"))
            {
                p = p.Substring(1);
            }

            return Path.Combine(this._rootPath, p);
        }

        public void IncrementSchemaVersion()
        {
            throw new NotImplementedException();
        }

        public Dictionary<string, object> aux
        {
            get;
        }

        public long userId
        {
            get
            {
                throw new NotImplementedException();
            }

            set
            {
                throw new NotImplementedException();
            }
        }
        public long SucursalId
        {
            get
            {
                if (!this._sucursalId.HasValue)
                {
                    // The lookup runs only on the first read that finds no cached value.
                    var repPV = new Repository.RepPuntoVenta();
                    var pv = (PuntoVenta)repPV.GetInstance(Context.Instance, ClientConfiguration.Instance.PuntoDeVentaId, false);
                    // A missing point of sale throws with its id in the message and leaves
                    // _sucursalId null, so the next read tries the lookup again.
                    if (pv == null)
                        throw new Exception("No se encontró un PV con ID " + ClientConfiguration.Instance.PuntoDeVentaId + " en la base local");
                    // .Value throws InvalidOperationException if the point of sale has no
                    // SUCU_ID_SUCU, and nothing is cached in that case.
                    this._sucursalId = pv.SUCU_ID_SUCU.Value;
                }
                return this._sucursalId.Value;
            }
        }
    }
}

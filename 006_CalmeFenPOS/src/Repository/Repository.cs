/*
 * Process-wide access point that hands out one repository per table, creating each the first time
 * it is requested. The constructor takes the Context and ClientConfiguration singletons, and every
 * property builds its repository from them through LazyInitializer.EnsureInitialized on a private
 * field. Later calls return the stored object. Orden is the only repository that receives the
 * client configuration.
 */
using System.Threading;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Repository
{
    public class Repository : SingletonPOS<Repository>
    {
        static Repository instance;
        IContext context;


        private RepMaterial material;
        private RepConceptoCobroElectronico conceptoCobroElectronico;
        private RepBanco banco;
        private RepDescuentosYRecargosTarjeta descuentosYRecargosTarjeta;
        private RepDescuentosYRecargosEfectivo descuentosYRecargosEfectivo;
        private RepDepositoORetiro depositoORetiro;
        private RepRegistroMovimientoCaja registroMovimientoCaja;
        private RepCaja caja;
        private RepOrden orden;
        private RepStock stock;

        ClientConfiguration clientConfiguration;

        /// <summary>
        /// Reads the Context singleton on each access instead of caching the value.
        /// </summary>
        long sucursalId { get { return SingletonPOS<Context>.Instance.SucursalId; } }

        /// <summary>
        /// The repositories are built from these two fields, so both must be set here before any
        /// property is read.
        /// </summary>
        public Repository()
        {

            this.context = SingletonPOS<Context>.Instance;
            clientConfiguration = SingletonPOS<ClientConfiguration>.Instance;
        }


        public RepMaterial Material
        {
            get
            {
                // If two threads race, EnsureInitialized may run the factory more than once, but
                // only one instance is stored and every caller receives that same one.
                return LazyInitializer.EnsureInitialized(ref material, () => new RepMaterial(context));
            }
        }

        public RepConceptoCobroElectronico ConceptoCobroElectronico
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref conceptoCobroElectronico, () => new RepConceptoCobroElectronico(context));
            }
        }

        public RepBanco Banco
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref banco, () => new RepBanco(context));
            }
        }

        public RepDescuentosYRecargosTarjeta DescuentosYRecargosTarjeta
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref descuentosYRecargosTarjeta, () => new RepDescuentosYRecargosTarjeta(context));
            }
        }

        public RepDescuentosYRecargosEfectivo DescuentosYRecargosEfectivo
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref descuentosYRecargosEfectivo, () => new RepDescuentosYRecargosEfectivo(context));
            }
        }

        public RepDepositoORetiro DepositoORetiro
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref depositoORetiro, () => new RepDepositoORetiro(context));
            }
        }

        public RepRegistroMovimientoCaja RegistroMovimientoCaja
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref registroMovimientoCaja, () => new RepRegistroMovimientoCaja(context));
            }
        }

        public RepCaja Caja
        {
            get
            {
                return LazyInitializer.EnsureInitialized(ref caja, () => new RepCaja(context));
            }
        }

        public RepOrden Orden
        {
            get
            {
                // RepOrden also needs the client configuration, which it uses to build its
                // ActualizadorDeOrden.
                return LazyInitializer.EnsureInitialized(ref orden, () => new RepOrden(context, clientConfiguration));
            }
        }

        public RepStock Stock
        {
            get
            {
                // Follows the same once-per-field pattern as the other properties, built on the
                // shared context.
                return LazyInitializer.EnsureInitialized(ref stock, () => new RepStock(context));
            }
        }

    }
}

/*
 * Holds the display state for one entity's synchronization and notifies bound listeners through
 * INotifyPropertyChanged. The constructor derives a display name from the raw entity name and sets
 * a waiting status. Callers then update the counters, percent, status and completion flag through
 * the property setters. Each setter stores its value and then raises PropertyChanged with its own
 * property name, without comparing old and new values, so assigning an unchanged value still
 * notifies listeners. PercentComplete is stored on its own and is never computed here from the two
 * counters.
 */
using System;

namespace DriversPOSCommon
{
    /// <summary>
    /// Represents synchronization progress for a single entity
    /// </summary>
    public class EntitySyncProgress : System.ComponentModel.INotifyPropertyChanged
    {
        private string _entityName;
        private string _displayName;
        /// <summary>
        /// The counters are long so that large record counts fit, and nothing in this class keeps
        /// TotalProcessed at or below TotalRemote.
        /// </summary>
        private long _totalProcessed;
        private long _totalRemote;
        private int _percentComplete;
        private string _status;
        private bool _isCompleted;

        public string EntityName
        {
            get { return _entityName; }
            set
            {
                _entityName = value;
                OnPropertyChanged(nameof(EntityName));
            }
        }

        public string DisplayName
        {
            get { return _displayName; }
            set
            {
                _displayName = value;
                OnPropertyChanged(nameof(DisplayName));
            }
        }

        public long TotalProcessed
        {
            get { return _totalProcessed; }
            set
            {
                _totalProcessed = value;
                OnPropertyChanged(nameof(TotalProcessed));
            }
        }

        public long TotalRemote
        {
            get { return _totalRemote; }
            set
            {
                _totalRemote = value;
                OnPropertyChanged(nameof(TotalRemote));
            }
        }

        public int PercentComplete
        {
            get { return _percentComplete; }
            set
            {
                _percentComplete = value;
                OnPropertyChanged(nameof(PercentComplete));
            }
        }

        public string Status
        {
            get { return _status; }
            set
            {
                _status = value;
                OnPropertyChanged(nameof(Status));
            }
        }

        public bool IsCompleted
        {
            get { return _isCompleted; }
            set
            {
                _isCompleted = value;
                OnPropertyChanged(nameof(IsCompleted));
            }
        }

        /// <summary>
        /// The assignments go through the setters, but no handler can be attached while the
        /// constructor runs, so these raise no visible events. A null entityName reaches the
        /// default case of GetFriendlyName, where Replace throws NullReferenceException.
        /// </summary>
        public EntitySyncProgress(string entityName)
        {
            EntityName = entityName;
            DisplayName = GetFriendlyName(entityName);
            Status = "Esperando...";
            PercentComplete = 0;
            IsCompleted = false;
        }

        /// <summary>
        /// Matches the raw name exactly and case-sensitively against a fixed table of Spanish
        /// labels. Unknown names fall to the default case, which only swaps underscores for spaces,
        /// so "FORMA_PAGO" becomes "FORMA PAGO".
        /// </summary>
        private string GetFriendlyName(string entityName)
        {
            // Convert entity names to user-friendly display names
            switch (entityName)
            {
                case "CLIENTE_POS": return "Clientes";
                case "MATERIAL": return "Productos";
                case "STOCK": return "Stock";
                case "VENDEDORES_HABITUALE": return "Vendedores";
                case "TIPO_DE_DOCUMENTO": return "Tipos Documento";
                case "CONCEPTO_DE_COBRO_EL": return "Formas de Pago";
                case "TIPODEFACTURA": return "Tipos Factura";
                case "MONEDA": return "Monedas";
                case "BANCO": return "Bancos";
                case "CAJA": return "Cajas";
                case "PROVINCIA": return "Provincias";
                case "PAIS": return "Países";
                case "CONDICION_IVA": return "Condiciones IVA";
                case "CONDICION_VENTA": return "Condiciones Venta";
                case "PUNTO_VENTA": return "Puntos de Venta";
                case "OrdenVenta": return "Órdenes de Venta";
                case "CIERRE_DE_CAJA": return "Cierres de Caja";
                case "DEPOSITO_O_RETIRO": return "Depósitos/Retiros";
                case "GRUPO_MATERIAL": return "Grupos";
                case "SUBGRUPO_MATERIAL": return "Subgrupos";
                case "UBICACION_STOCK": return "Ubicaciones";
                case "TarjetaConCarga": return "Tarjetas Carga";
                case "UBICACION_POR_SUCURS": return "Ubic. x Sucursal";
                case "DESCUENTOS_Y_RECARGO": return "Desc/Rec Efectivo";
                case "DESCUENTOS_RECARGOS_": return "Desc/Rec Tarjeta";
                case "ESCALAMIENTO_DE_DESC": return "Escalamiento Desc";
                case "FACTURA_SEGUN_CONDIC": return "Factura x Condición";
                case "NRO_POR_PTO_DE_VENTA": return "Números x PV";
                default: return entityName.Replace("_", " ");
            }
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            // The null-conditional invoke does nothing when no handler is subscribed. The setters
            // pass names explicitly, so CallerMemberName fills in the name only when a caller
            // leaves the argument out.
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}

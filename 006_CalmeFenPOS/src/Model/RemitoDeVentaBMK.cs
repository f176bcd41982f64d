/*
 * Flat, denormalised view of one sales delivery note. It carries client, distribution-centre,
 * issuer, order and VAT-condition columns beside the note's own fields. The SYSTEM_USER_ comments
 * mark which source each group of columns comes from. The class has no JSON attributes, so any
 * serialisation uses the property names as they stand. Only entityName and key work among the
 * IInstance members; the others throw NotImplementedException.
 */
using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class RemitoDeVentaBMK : IInstance
    {
        //SYSTEM_USER_REMITO_DE_VENTA
        public Nullable<Int32> REDV_NRO { get; set; }
        //SYSTEM_USER_CLIENTE
        public Nullable<Int64> CLIE_ID_CLIE { get; set; }
        /// <summary>
        /// CLIE_NOMBRE is also the source of this record's key.
        /// </summary>
        public  String CLIE_NOMBRE { get; set; }
        public  String CLIE_RAZON_SOCIAL { get; set; }
        public  String CLIE_CUIT { get; set; }
        public  String CLIE_NRO_IIBB { get; set; }
        /// <summary>
        /// Activity is held as text, not Boolean, so callers compare it as a string.
        /// </summary>
        public  String CLIE_ACTIVO { get; set; }
        public  Nullable<Int32> CLIE_ID_INTEGRACION_TN { get; set; }
        public  String CLIE_CODIGO { get; set; }
        public  Nullable<DateTime> CLIE_INICIO_ACTIVIDADES { get; set; }
        public  String CLIE_WEB { get; set; }
        public  String CLIE_DOMICILIO { get; set; }
        public  String CLIE_CP { get; set; }
        public  String CLIE_LOCALIDAD { get; set; }
        public  String CLIE_TE1 { get; set; }
        public  String CLIE_TE2 { get; set; }
        public  String CLIE_FAX { get; set; }
        public  Nullable<Int32> CLIE_ARHC_ID_1093 { get; set; }
        public  Nullable<Int32> CLIE_DIA_FACTURACION { get; set; }
        public  Nullable<Int32> CLIE_PLAZO_DIAS_DE_PAGO { get; set; }
        /// <summary>
        /// Of the client columns, only this one is a Double; the credit limit below is a Decimal.
        /// </summary>
        public  Nullable<Double> CLIE_DESCUENTO_PAGO_TEMP { get; set; }
        public  String CLIE_SE_FACTURA_MES_VENCI { get; set; }
        public  String CLIE_ESQUEMA { get; set; }
        public  Nullable<DateTime> CLIE_INICIO_SERVICIO { get; set; }
        public  Nullable<Decimal> CLIE_CREDITO_MAXIMO_COMO_ { get; set; }
        public  String CLIE_ULTIMA_EVALUACION { get; set; }
        public  Nullable<DateTime> REDV_FECHA { get; set; }
        //SYSTEM_USER_CENTRO_DE_DISTRIBUCION
        public  Nullable<Int64> CEDI_ID_CEDI { get; set; }
        public  String CEDI_NOMBRE { get; set; }
        public  String CEDI_UBICACION_EXTERNA { get; set; }
        public  String CEDI_COMENTARIO { get; set; }
        public  String CEDI_UBICACION_DE_RESERVA { get; set; }
        //SYSTEM_USER_REMITO_DE_VENTA
        public  String REDV_OBSERVACIONES { get; set; }
        //SYSTEM_USER_EMISOR
        public  String EMISOR_CUIT { get; set; }
        public  String EMISOR_NRO_IIBB { get; set; }
        public  Nullable<DateTime> EMISOR_INICIO_ACTIVIDADES { get; set; }
        public  String EMISOR_RAZON_SOCIAL { get; set; }
        public  String EMISOR_DOMICILIO { get; set; }
        public  String EMISOR_LOCALIDAD { get; set; }
        /// <summary>
        /// A client column, even though it sits inside the issuer group.
        /// </summary>
        public  String CLIE_PROVINCIA { get; set; }
        //SYSTEM_USER_REMITO_DE_VENTA
        public  Nullable<Int32> REDV_USUARIO_DESPACHANTE { get; set; }
        //SYSTEM_USER_EMISOR
        public  Nullable<Int32> EMISOR_ISOLOGO1 { get; set; }
        //SYSTEM_USER_PEDIDO
        public  Nullable<Int64> PEDI_ID_PEDI { get; set; }
        //SYSTEM_USER_CONDICION_DE_IVA
        public  String COIV_DESCRIPCION { get; set; }
        //SYSTEM_USER_PEDIDO
        public  Nullable<Int32> PEDI_NRO_PEDIDO { get; set; }
        public  Nullable<DateTime> PEDI_FECHA { get; set; }
        public  String PEDI_INSTRUCCIONES { get; set; }
        public  String PEDI_FORMA_DE_ENTREGA { get; set; }
        public  Nullable<Int32> PEDI_USUARIO_SOLICITANTE { get; set; }
        public  String PEDI_CODIGO_POSTAL_DE_ENV { get; set; }
        /// <summary>
        /// Free shipping is held as text, not Boolean.
        /// </summary>
        public  String PEDI_ENVIO_GRATUITO { get; set; }
        public  String PEDI_DIRECCION_DE_ENVIO { get; set; }
        public  String PEDI_CIUDAD_DE_ENVIO { get; set; }
        public  String PEDI_PAIS_DE_ENVIO { get; set; }
        public  String PEDI_PISO_DE_ENVIO { get; set; }
        public  String PEDI_LOCALIDAD_DE_ENVIO { get; set; }
        public  String PEDI_PROVINCIA_DE_ENVIO { get; set; }
        public  String PEDI_EMPRESA_DE_ENVIO { get; set; }
        public  String PEDI_TIPO_DE_ENVIO { get; set; }
        public  Nullable<Decimal> PEDI_COSTO_ENVIO_EMPRESA { get; set; }
        public  Nullable<Decimal> PEDI_COSTO_ENVIO_CLIENTE { get; set; }
        /// <summary>
        /// Minimum and maximum delivery delay are whole numbers; no unit is set here.
        /// </summary>
        public  Nullable<Int32> PEDI_TARDANZA_MINIMA_ENTR { get; set; }
        public  Nullable<Int32> PEDI_TARDANZA_MAXIMA_ENTR { get; set; }
        public  String PEDI_ESTADO_ACTUAL_DEL_PE { get; set; }
        public  Nullable<Int32> PEDI_ORDER_ID { get; set; }
        //SYSTEM_USER_REMITO_DE_VENTA
        public  String REDV_DOMICILIO_DE_ENTREGA { get; set; }
        /// <summary>
        /// Dispatcher name, kept beside the dispatcher id REDV_USUARIO_DESPACHANTE.
        /// </summary>
        public  String REDV_USUARIO_DESPACHANTE_NOMBR { get; set; }

        /// <summary>
        /// Nothing here fills the id; it stays null unless a caller sets it.
        /// </summary>
        public Nullable<Int64> id { get; set; }

        public String entityName { get { return "REMITO_DE_VENTA"; } }

        public void EnableLazyLoading(ICoordinator coordinator, IContext context)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Keyed by client name, not by note number, so all notes of one client get equal keys;
        /// with no client name the key is built from null.
        /// </summary>
        public InstanceKey key { get { return new InstanceKey(entityName, CLIE_NOMBRE); } }

        public bool Equals(IInstance o, bool recursive)
        {
            throw new NotImplementedException();
        }

        public void FillFromDynamics(IContext context, dynamic data, RepoInstanceBag repoInstances)
        {
            throw new NotImplementedException();
        }
    }
}

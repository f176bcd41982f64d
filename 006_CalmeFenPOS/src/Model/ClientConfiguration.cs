/*
 * Client settings object reached through ClientConfiguration.Instance; Context reads its SchemaId
 * and PuntoDeVentaId from here. Most members are plain properties. CtaCteBoton always reads false
 * and discards writes. MaximoSinCUIT turns null into a default of 1000. EsVistaVendedor compares
 * TipoDeVista, lower-cased, with the vendedor constant.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using CalmeFen.POS.Core;
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Model
{
    public class ClientConfiguration : SingletonPOS<ClientConfiguration>
    {

		public bool FastSearch { get; set; }
		public int SchemaId { get; set; }
		public int PuntoDeVentaId { get; set; }

		public string TipoDeVista { get; set; }

		public long? TipoDeFacturaId { get; set; }
		public long? TipoDeFacturaId2 { get; set; }

		public int Puerto1 { get; set; }
		public int Puerto2 { get; set; }

		public string Driver1 { get; set; }
		public string Driver2 { get; set; }

		public string RazonSocial { get; set; }

		public int CajaId { get; set; }

		public string DatabasePath { get; set; }

		public bool NoValidaStock { get; set; }

		public bool ParallelPrinting { get; set; }

		public bool Debug { get; set; }

		public bool EntregaAdomicilio { get; set; }

		public bool ImprimeSiempre { get; set; }

		/// <summary>
		/// The getter is fixed at false and the setter discards its value, so assigned or
		/// deserialized values have no effect.
		/// </summary>
		public bool CtaCteBoton { get { return false; } set { } }

		public bool ImprimeRemito { get; set; }
		public bool ModificaPrecio { get; set; }

		public string Host { get; set; }

		public string NewApiHost { get; set; }

		public bool SaldodeCaja { get; set; }

		public string ObservacionesDefault { get; set; }

		public Dictionary<string, int> Cajas { get; set; }

		public string Driver1Path { get; set; }
		public string Driver2Path { get; set; }

		public object CajaDestinoDefaultId { get; set; }

		public string TiposDeFacturasPermitidos { get; set; }

		public string IP1 { get; set; }

		public bool ImprimeTicketDeCambio { get; set; }

		public bool ImprimeUnTicketDeCambioPorItem { get; set; }

		public string BarcodeMask { get; set; }

		public bool SoloFinales { get; set; }

		public bool OcultarStock { get; set; }

    // Restricción en importe para no solicitar cuit
    public int? MaximoSinCUIT {
    get
    {
      // Never returns null: it reads the backing int, which starts at 1000.
      return MaximoSinCUITDefault;
    }
    set
    {
      // Assigning null restores the 1000 default instead of storing null; for example, setting 500
      // and then null reads back 1000.
      if(value.HasValue)
        this.MaximoSinCUITDefault = value.Value;
      else
        this.MaximoSinCUITDefault = K_DEFAULT_MAXIMO_SIN_CUIT;
    }
  }

    /// <summary>
    /// Backing value for MaximoSinCUIT, initialised to the default before any assignment.
    /// </summary>
    private int MaximoSinCUITDefault = K_DEFAULT_MAXIMO_SIN_CUIT;

    private const int K_DEFAULT_MAXIMO_SIN_CUIT = 1000;

		public string InterfazDeVentas { get; set; }

    public int? PuntoDeVentaManualId { get; set; }

    /// <summary>
    /// Known TipoDeVista values; only the vendedor one is tested in this class.
    /// </summary>
    public const string K_TIPO_VISTA_VENDEDOR = "vendedor";
    public const string K_TIPO_VISTA_CAJA = "caja";
    public const string K_TIPO_VISTA_COMANDERA = "comandera";
    
    public bool EsVistaVendedor()
    {
      // TipoDeVista must be set, because ToLower on a null view type throws
      // NullReferenceException; the lower-casing uses the current culture.
      return this.TipoDeVista.ToLower() == K_TIPO_VISTA_VENDEDOR;
    }
    
    public CalmeFen.Interfaces.DbEngine DbEngine { get; set; }
		public string DbServer { get; set; }

		public bool ChequeoOnlineStock { get; set; }

		public bool EmailObligatorio { get; set; }
    public int LocalCajaLanPuerto { get; set; }

    public string LocalCajaLanClave { get; set; }

    public string LocalCajaLanUrlDeCaja { get; set; }
    }

}

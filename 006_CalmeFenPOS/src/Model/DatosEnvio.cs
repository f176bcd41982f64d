/*
 * Plain data holder with no logic: a nullable date, text fields such as Direccion and Localidad,
 * and two nullable ids.
 */
using System;

namespace CalmeFen.POS.Model
{
    public class DatosEnvio
	{

        public DateTime? FechaDeEntrega { get; set; }
		public string RangoHorario { get; set; }
		public string Direccion { get; set; }

		public string CodigoPostal { get; set; }

		public string Localidad { get; set; }

		public string Observaciones { get; set; }
		public long? PROV_ID_PROV { get; set; }
		public long? PAIS_ID_PAIS { get; set; }


	}

}

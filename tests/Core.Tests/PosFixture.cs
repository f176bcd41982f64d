/*
 * Builds the shared environment for the "pos" collection: a unique temporary root folder, a
 * Context bound to it, a saved client configuration, a created schema and seeded rows for branch
 * 10. xUnit creates one PosFixture for the collection and passes it to every class marked with it.
 * After the last test it calls Dispose, which deletes the whole folder. NoProgress records driver
 * progress messages for the tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using CalmeFen.POS;
using CalmeFen.POS.Core;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;
using DriversPOSCommon;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// One POS terminal on a fresh SQLite file: the configuration is saved through ConfigurationService,
    /// the schema created by EnsureSchema and a branch (10) with its point of sale, till, stock and
    /// payment rules loaded.
    /// </summary>
    public class PosFixture : IDisposable
    {
        /// <summary>
        /// A fresh GUID in the folder name keeps each fixture's database and cache apart from other
        /// runs.
        /// </summary>
        public string Root { get; } = Path.Combine(Path.GetTempPath(), "calmefen-pos-" + Guid.NewGuid().ToString("N"));
        public Context Context { get; }
        public ClientConfiguration Conf { get; }
        public const long Sucursal = 10;

        public PosFixture()
        {
            Directory.CreateDirectory(Root);
            // SQLite is selected in the settings before anything opens the database.
            Application.SetSettings(new CalmeFenAppSettings { DbEngine = DbEngine.SQLite, MetaConnectionString = "Data Source=pos.db" });
            // The login "ana" is the user the discount-ceiling check runs as.
            Context = new Context(Root) { login = "ana" };
            Conf = NewConfiguration();
            // Saving must report no validation errors, or building the fixture fails.
            Assert.Empty(ConfigurationService.Save(Conf, Context, Root));
            DatabaseSchemaService.EnsureSchema(Context);
            // The seed ties point of sale 1 (number 3), stock location 5 and tills 1 and 2 to
            // branch 10. It also adds two materials with 10 and 5 units, a 20 percent discount
            // ceiling for login Ana, and a Visa rule of 0 for one instalment and 15 for three.
            DatabaseAccess.ExecuteSQL(@"
                INSERT INTO ENT_PUNTO_VENTA (PUVE_ID, PUVE_NOMBRE, PUVE_NUMERO, PUVE_ELECTRONICO, SUCU_ID_SUCU) VALUES (1, 'Mostrador', 3, 'N', 10);
                INSERT INTO ENT_UBICACION_STOCK (CEDI_ID, CEDI_NOMBRE) VALUES (5, 'Salón');
                INSERT INTO ENT_UBICACION_POR_SUCURS (UBPS_ID, CEDI_ID_CEDI, SUCU_ID_SUCU) VALUES (1, 5, 10);
                INSERT INTO ENT_CAJA (CAJA_ID, CAJA_DESCRIPCION, CAJA_CERRADA) VALUES (1, 'Caja 1', 'N'), (2, 'Tesoro', 'N');
                INSERT INTO ENT_TIPODEFACTURA (TIFA_ID, TIFA_NOMBRE, TIFA_CODIGO_AFIP_FA, TIFA_CODIGO_AFIP_NC) VALUES (1, 'B', 6, 8), (2, 'A', 1, 3);
                INSERT INTO ENT_MONEDA (MONE_ID, MONE_NOMBRE, MONE_CODIGO, MONE_COTIZACION) VALUES (1, 'Peso', 'ARS', 1);
                INSERT INTO ENT_MATERIAL (MATE_ID, MATE_NOMBRE, MATE_CODIGO_DE_BARRA, MATE_PRECIO_DE_VENTA, PAPL_PRECIO_FINAL, ALIV_ID_ALIV, MATE_ES_GENERICO)
                    VALUES (1, 'Yerba', '779001', 100, 121, 21, 'N'), (2, 'Mate', '779002', 12.5, 15.125, 21, 'N');
                INSERT INTO ENT_STOCK (STOC_ID, MATE_ID_MATE, CEDI_ID_CEDI, STOC_CANTIDAD) VALUES (1, 1, 5, 10), (2, 2, 5, 5);
                INSERT INTO ENT_VENDEDORES_HABITUALE (VEHA_ID, VEHA_NOMBRE) VALUES (7, 'Beto');
                INSERT INTO ENT_ESCALAMIENTO_DE_DESC (ESDD_ID, ESDD_LOGIN, ESDD_PORCENTAJE_MAXIMO) VALUES (1, 'Ana', 20);
                INSERT INTO ENT_BANCO (BANC_ID, BANC_NOMBRE) VALUES (2, 'Nación');
                INSERT INTO ENT_CONCEPTO_DE_COBRO_EL (CDCE_ID, CDCE_NOMBRE, CDCE_DIMINUTIVO) VALUES (3, 'Visa', 'VI'), (9, 'Devolución', 'DE');
                INSERT INTO ENT_DESCUENTOS_RECARGOS_ (DETA_ID, SUCU_ID_SUCU, BANC_ID_BANC, CDCE_ID_CDCE, DETA_1, DETA_3) VALUES (1, 10, 2, 3, 0, 15);",
                null, DatabaseManager.Instance.ConnectionString, Context);
        }

        /// <summary>
        /// Returns a new valid configuration on each call, so a test can change its copy without
        /// touching Conf; invoice type 1 is the fixture's 'B', which is in the allowed list.
        /// </summary>
        public static ClientConfiguration NewConfiguration()
        {
            return new ClientConfiguration
            {
                SchemaId = 7, PuntoDeVentaId = 1, TipoDeVista = "caja", Driver1 = "EPSON2G", CajaId = 1,
                TipoDeFacturaId = 1, TiposDeFacturasPermitidos = "B, A", DbEngine = DbEngine.SQLite
            };
        }

        public void Dispose()
        {
            Directory.Delete(Root, true);
        }
    }

    /// <summary>
    /// With CollectionDefinition and ICollectionFixture, this empty class makes xUnit share one
    /// PosFixture across the whole collection.
    /// </summary>
    [CollectionDefinition("pos")]
    public class PosCollection : ICollectionFixture<PosFixture>
    {
    }

    public class NoProgress : IProgress
    {
        public List<string> Texts { get; } = new List<string>();

        /// <summary>
        /// Keeps every message in arrival order and ignores the percentage.
        /// </summary>
        public void InformProgress(string text, int percent)
        {
            Texts.Add(text);
        }
    }
}

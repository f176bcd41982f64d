/*
 * Tests the shared library pieces the drivers depend on: the JSON form of a Ticket, SQLite access
 * through DatabaseAccess, the ticket validator and the CUIT check digit. Each test builds its own
 * data. The SQLite test uses a throwaway file in the temp folder rather than the POS fixture.
 */
using System;
using System.Collections.Generic;
using System.IO;
using CalmeFen.Interfaces;
using CalmeFen.Libs;
using CalmeFen.Libs.Std;
using DriversPOSCommon;
using Xunit;

namespace Libs.Tests
{
    public class LibsTests
    {
        /// <summary>
        /// The customer name holds non-ASCII letters, so the round trip also covers text encoding.
        /// </summary>
        static Ticket NewTicket() => new Ticket
        {
            tipoFactura = EnumTipoFactura.FacturaB,
            customerName = "Perez ñandú",
            items = new List<TicketItem> { new TicketItem { title = "Yerba", quantity = 2, total = 12.5m, alicIVA = 21 } },
            payments = new List<TicketPayment>()
        };

        [Fact]
        public void TicketSurvivesTheJsonTheDriversRead()
        {
            var back = JSonUtils.DeserializeObject<Ticket>(JSonUtils.SerializeObject(NewTicket()));
            Assert.Equal("Perez ñandú", back.customerName);
            Assert.Equal(EnumTipoFactura.FacturaB, back.tipoFactura);
            Assert.Equal(12.5m, back.items[0].total);
        }

        [Fact]
        public void SqliteKeepsMoneyFractionsAndPages()
        {
            Application.SetSettings(new CalmeFenAppSettings { DbEngine = DbEngine.SQLite });
            var cs = "Data Source=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
            var ctx = new SimpleContext();
            DatabaseAccess.ExecuteSQL("CREATE TABLE T (ID INTEGER PRIMARY KEY, PRECIO NUMERIC)", null, cs, ctx);
            foreach (var (id, precio) in new[] { (1L, 1m), (2L, 2m), (3L, 12.5m) })
                DatabaseAccess.ExecuteSQL("INSERT INTO T VALUES (@ID, @PRECIO)", new List<System.Data.Common.DbParameter> {
                    DatabaseAccess.CreateParameterLong("@ID", id), DatabaseAccess.CreateParameterDecimal("@PRECIO", precio) }, cs, ctx);

            var dt = DatabaseAccess.GetDataTable("SELECT * FROM T ORDER BY ID", cs, ctx);
            // The NUMERIC column returns 12.5 as a decimal without rounding, and multiplying it in
            // SQL gives 37.5 after conversion.
            Assert.Equal(12.5m, dt.Rows[2]["PRECIO"]);
            var calculado = DatabaseAccess.GetDataTable("SELECT PRECIO * 3 AS TRIPLE FROM T ORDER BY ID", cs, ctx);
            Assert.Equal(37.5m, Convert.ToDecimal(calculado.Rows[2]["TRIPLE"]));
            // COUNT(*) comes back as a long, not an int.
            Assert.Equal(3L, DatabaseAccess.ExecuteScalar("SELECT COUNT(*) FROM T", null, cs, ctx));
            // The filter PRECIO > 1 leaves IDs 2 and 3, and the page, ordered by ID, holds only ID
            // 2.
            var page = DatabaseAccess.GetPaginatedDataTable("ID, PRECIO", "T", "PRECIO > 1", "ID", "", 0, 1, null, cs, ctx);
            Assert.Equal(2L, page.Rows[0]["ID"]);
            Assert.Single(page.Rows);
        }

        [Fact]
        public void TicketValidatorAcceptsAGoodTicketAndRefusesAnEmptyOne()
        {
            TicketValidator.Validate(NewTicket());
            var empty = NewTicket();
            empty.items.Clear();
            Assert.Contains("no tiene ítems", Assert.Throws<TicketValidation>(() => TicketValidator.Validate(empty)).Message);
            var facturaA = NewTicket();
            facturaA.tipoFactura = EnumTipoFactura.FacturaA;
            facturaA.customerDocumentType = EnumTipoDocumento.CUIT;
            // This number has the same first ten digits as the valid CUIT below but ends in 0
            // instead of 6, so its check digit is wrong.
            facturaA.customerDocumentNumber = 20123456780;
            Assert.Contains("no es un CUIT válido", Assert.Throws<TicketValidation>(() => TicketValidator.Validate(facturaA)).Message);
        }

        [Fact]
        public void CuitCheckDigit()
        {
            // The last digit is the check digit: changing it, or leaving it off as in the
            // ten-digit case, makes the CUIT invalid.
            Assert.True(new CUIT("20-12345678-6").EsValido);
            Assert.False(new CUIT("20-12345678-0").EsValido);
            Assert.False(new CUIT("2012345678").EsValido);
        }
    }
}

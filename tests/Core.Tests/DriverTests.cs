/*
 * Checks how the POS talks to external fiscal-printer drivers. DriverOutputParser turns driver
 * text into a result or an exception, BuildDriverStartInfo picks the executable and arguments from
 * the driver name, and PrintViaExternalDriver runs a real process and writes the outcome onto the
 * ticket. The last test uses shell scripts named like the drivers inside the fixture's root
 * folder, so it relies on /bin/sh and Unix file modes.
 */
using System;
using System.IO;
using CalmeFen.Libs;
using CalmeFen.POS.Helpers;
using CalmeFen.POS.Repository;
using DriversPOSCommon;
using Xunit;

namespace Core.Tests
{
    [Collection("pos")]
    public class DriverTests
    {
        readonly PosFixture f;

        public DriverTests(PosFixture fixture)
        {
            f = fixture;
        }

        [Fact]
        public void DriverOutputIsReadAsNumberJsonLastNumericLineOrError()
        {
            var parser = new DriverOutputParser(new NoProgress());
            // A bare number, a JSON result, or a last numeric line after progress text all yield
            // the number. Output starting with ERROR: becomes a fixed connection message, other
            // text is thrown as it is, and empty output is an error.
            Assert.Equal(170, parser.Process("170\r\n").Number);
            var json = parser.Process("{\"Number\":12,\"Ok\":false,\"ErrorMessage\":\"Sin papel\"}");
            Assert.Equal((12, false, "Sin papel"), (json.Number, json.Ok, json.ErrorMessage));
            Assert.Equal(171, parser.Process("Abriendo comprobante\r\n171\r\n").Number);
            Assert.Equal("La impresora no esta correctamente conectada. Verifique.", Assert.Throws<Exception>(() => parser.Process("ERROR:Error de apertura")).Message);
            Assert.Equal("Tapa abierta", Assert.Throws<Exception>(() => parser.Process("Tapa abierta")).Message);
            Assert.StartsWith("El driver no devolvió ninguna respuesta", Assert.Throws<Exception>(() => parser.Process("")).Message);
        }

        [Fact]
        public void DriverStartInfoFollowsTheDriverName()
        {
            var ticket = new Ticket();
            // A plain name maps to NAME.EXE in the drivers folder, and the arguments are the
            // URI-escaped JSON of the ticket. A .DLL name becomes the .EXE in the application
            // folder when no drivers folder is given.
            var (exe, args) = HelperTicketPrinting.BuildDriverStartInfo("EPSON2G", ticket, "/opt/drivers", "/app");
            Assert.Equal(Path.Combine("/opt/drivers", "EPSON2G.EXE"), exe);
            Assert.Equal(JSonUtils.SerializeObject(ticket, false), Uri.UnescapeDataString(args));
            Assert.Equal(Path.Combine("/app", "HAS2G.EXE"), HelperTicketPrinting.BuildDriverStartInfo("HAS2G.DLL", ticket, null, "/app").fileName);
            (exe, args) = HelperTicketPrinting.BuildDriverStartInfo("HasarTM1000", ticket, "/opt/drivers", "/app");
            Assert.Equal(Path.Combine("/opt/drivers", "HASAR.EXE"), exe);
            Assert.StartsWith("HasarTM1000 ", args);
            Assert.Throws<Exception>(() => HelperTicketPrinting.BuildDriverStartInfo("TMT88VB.DLL", ticket, "/opt/drivers", "/app"));
        }

        [Fact]
        public void PrintViaExternalDriverRunsTheDriverAndReadsItsOutput()
        {
            string dir = Path.Combine(f.Root, "drivers");
            Directory.CreateDirectory(dir);
            Driver(dir, "EPSON2G.EXE", "echo 'Impresión en curso'\necho 170");
            var ticket = new Ticket();
            var res = HelperTicketPrinting.PrintViaExternalDriver("EPSON2G", ticket, new NoProgress(), dir, null, f.Context);
            // The script prints a progress line before 170. The number is copied onto the ticket,
            // which stays not cancelled.
            Assert.Equal((170, 170, false), (res.Number, ticket.number, ticket.cancelled));

            Driver(dir, "HAS2G.EXE", "echo '{\"Number\":0,\"Ok\":false,\"ErrorMessage\":\"Falta papel en la impresora (bobina)\"}'");
            res = HelperTicketPrinting.PrintViaExternalDriver("HAS2G.DLL", ticket, new NoProgress(), dir, null, f.Context);
            // A JSON failure from the driver comes back with its message and marks the ticket
            // cancelled.
            Assert.Equal("Falta papel en la impresora (bobina)", res.ErrorMessage);
            Assert.True(ticket.cancelled);

            Driver(dir, "EPSON2G.EXE", "echo 'Año fiscal cerrado'\nexit 2");
            // A nonzero exit code throws, quoting both the code and the driver's output.
            var error = Assert.Throws<Exception>(() => HelperTicketPrinting.PrintViaExternalDriver("EPSON2G", ticket, new NoProgress(), dir, null, f.Context));
            Assert.Contains("código de error 2. Salida: Año fiscal cerrado", error.Message);
        }

        static void Driver(string dir, string name, string script)
        {
            string path = Path.Combine(dir, name);
            // The shebang line plus owner read, write and execute rights let the process start the
            // file directly.
            File.WriteAllText(path, "#!/bin/sh\n" + script + "\n");
            File.SetUnixFileMode(path, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
        }
    }
}

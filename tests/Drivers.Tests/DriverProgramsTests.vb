Imports System.IO
Imports System.Text
Imports CalmeFen.Libs
Imports DriversPOSCommon
Imports Xunit

' The programs and HAS2GPrinterTests share the stand-in printers' files: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each driver program is started as the POS starts it (stubs/DriverLauncher/&lt;NAME&gt;.EXE with
''' the URL-escaped ticket JSON) and prints on the stand-in device.
''' </summary>
Public Class DriverProgramsTests
    ''' <summary>
    ''' A one-item sale as the point of sale sends it, pointed at the loopback address on port 7;
    ''' the expected-output tests below depend on its single item.
    ''' </summary>
    Const Venta As String = "{""tipoFactura"":82,""port"":7,""IP"":""127.0.0.1"",""items"":[{""title"":""Café"",""quantity"":1,""total"":121,""alicIVA"":21}]}"
    ''' <summary>
    ''' The same ticket with an empty item list, used to drive each program's refusal path.
    ''' </summary>
    Const SinItems As String = "{""tipoFactura"":82,""port"":7,""IP"":""127.0.0.1"",""items"":[]}"

    ''' <summary>
    ''' Climbs from the test output folder until a parent holds stubs/DriverLauncher, starts the
    ''' named program there with the given arguments, and returns its trimmed standard output.
    ''' </summary>
    Private Shared Function Ejecutar(programa As String, ParamArray args() As String) As String
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(carpeta, "stubs", "DriverLauncher"))
            carpeta = Path.GetDirectoryName(carpeta.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' Arguments beginning with "{" are URL-escaped, so the JSON reaches the program as a
        ' single argument. For example, {"port":7} becomes %7B%22port%22%3A7%7D, with no spaces or
        ' quotes left to split it.
        Dim inicio As New ProcessStartInfo(Path.Combine(carpeta, "stubs", "DriverLauncher", programa & ".EXE"),
                                           String.Join(" ", args.Select(Function(a) If(a.StartsWith("{"), Uri.EscapeDataString(a), a)))) With {
            .RedirectStandardOutput = True, .StandardOutputEncoding = New UTF8Encoding(False), .UseShellExecute = False}
        Using p As Process = Process.Start(inicio)
            ' A program that waits on a message box never ends: it is stopped and the test fails.
            Dim salida As Task(Of String) = p.StandardOutput.ReadToEndAsync()
            Dim termino As Boolean = p.WaitForExit(60000)
            If Not termino Then p.Kill()
            Assert.True(termino)
            ' Refusals are also expected to exit with code 0; only the printed text tells them
            ' apart.
            Assert.Equal(0, p.ExitCode)
            Return salida.Result.Trim()
        End Using
    End Function

    <Fact>
    Public Sub Epson2GPrintsTheTicketNumber()
        ' EPSON2G prints the bare ticket number; CInt throws if anything else is printed.
        Assert.True(CInt(Ejecutar("EPSON2G", Venta)) > 0)
    End Sub

    <Fact>
    Public Sub Epson2GRefusesATicketWithoutItems()
        Assert.Equal("El ticket no tiene ítems (cantidad 0 de ítems)", Ejecutar("EPSON2G", SinItems))
    End Sub

    <Fact>
    Public Sub Has2GPrintsTheTicketNumber()
        Assert.True(CInt(Ejecutar("HAS2G", Venta)) > 0)
    End Sub

    <Fact>
    Public Sub Has2GRefusesATicketWithoutItemsWithoutAMessageBox()
        ' HAS2G reports the refusal on standard output with an "ERROR:" prefix.
        Assert.Equal("ERROR:El ticket no tiene ítems (cantidad 0 de ítems)", Ejecutar("HAS2G", SinItems))
    End Sub

    <Fact>
    Public Sub HasarPrintsAnOkResponseWithTheNumber()
        ' HASAR takes its own name as the first argument before the ticket and answers with a JSON
        ' DriverResponse.
        Dim r As DriverResponse = JSonUtils.DeserializeObject(Of DriverResponse)(Ejecutar("HASAR", "HASAR", Venta))
        Assert.True(r.Ok)
        Assert.True(r.Number > 0)
    End Sub

    <Fact>
    Public Sub HasarRefusesATicketWithoutItems()
        Dim r As DriverResponse = JSonUtils.DeserializeObject(Of DriverResponse)(Ejecutar("HASAR", "HASAR", SinItems))
        Assert.False(r.Ok)
        Assert.Equal("Error imprimiendo pago: El comprobante no tiene ítems", r.ErrorMessage)
    End Sub

    <Fact>
    Public Sub HasarAnswersACierreZ()
        ' A Z report request carries no items and must still succeed.
        Assert.True(JSonUtils.DeserializeObject(Of DriverResponse)(Ejecutar("HASAR", "HASAR", "{""reporte"":""Z"",""port"":7}")).Ok)
    End Sub
End Class

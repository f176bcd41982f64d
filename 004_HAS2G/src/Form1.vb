' A Windows Forms test screen and a command-line entry point for an HAS2G fiscal printer driver.
' Each button builds a Ticket from the text boxes (IP, port, document number, description, amount)
' and hands it to one shared HAS2GPrinter. The printer handles A and B invoices, credit notes, Z
' and X closings, change slips, status and a report. When started with an argument, Form1_Load
' instead deserializes a URL-encoded JSON Ticket, prints it, writes the result or an "ERROR:" line
' to standard output and exits. The form implements IProgress and is handed to the printer's
' constructor; progress text is appended to log.txt.
Imports DriversPOSCommon
Imports HAS2GDLL
Imports System.IO
Imports System.IO.Ports
Imports CalmeFen.Interfaces
Imports CalmeFen.Libs
' CalmeFen.Libs has an Application class too; Application here is the Windows Forms one.
Imports Application = System.Windows.Forms.Application

Public Class Form1
    Implements IProgress
    ''' <summary>
    ''' One printer instance serves every handler and the command-line path; it receives the form
    ''' itself, which is the IProgress implementation below.
    ''' </summary>
    Dim printer As New HAS2GPrinter(Me)
    Private Sub butEmitirA_Click(sender As Object, e As EventArgs) Handles butEmitirA.Click
        Dim importeStr As String = txtImporte.Text.Replace(" ", "")
        ' Spaces are stripped and a trailing comma is padded before parsing, so "1 234," becomes
        ' "1234,00". Double.Parse follows the current culture, so the comma is read as a decimal
        ' separator only where that culture uses one.
        If importeStr.EndsWith(",") Then importeStr += "00"
        Dim importe As Double = Double.Parse(importeStr)
        Dim ticket As New Ticket
        ticket.tipoFactura = EnumTipoFactura.FacturaA
        ticket.port = CInt(txtPort.Text)
        ticket.items = New List(Of TicketItem)
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.customerTipoResponsabilidadIVA = 2
        ticket.customerDocumentType = 80
        ticket.customerName = "Test S.A."
        ticket.IP = txtIP.Text
        Long.TryParse(txtDNI.Text, ticket.customerDocumentNumber)
        Dim ti As New TicketItem
        ti.title = txtDescripcion.Text
        ti.quantity = 1
        ti.total = CDec(importe)
        ti.alicIVA = 21
        ticket.items.Add(ti)
        Try
            ' Emitir's returned string is shown in lblNro; any exception from the printer is shown
            ' as a message instead.
            lblNro.Text = printer.Emitir(ticket)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub butEmitir_Click(sender As Object, e As EventArgs) Handles butEmitir.Click
        Dim importeStr As String = txtImporte.Text.Replace(" ", "")
        If importeStr.EndsWith(",") Then importeStr += "00"
        Dim importe As Double = Double.Parse(importeStr)
        Dim ticket As New Ticket
        ticket.tipoFactura = EnumTipoFactura.FacturaB
        ticket.port = CInt(txtPort.Text)
        ticket.items = New List(Of TicketItem)
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.customerTipoResponsabilidadIVA = 0
        ticket.IP = txtIP.Text
        Long.TryParse(txtDNI.Text, ticket.customerDocumentNumber)
        Dim ti As New TicketItem
        ti.title = txtDescripcion.Text
        ti.quantity = 1
        ti.total = importe
        ti.alicIVA = 21
        ticket.items.Add(ti)
        Try
            lblNro.Text = printer.Emitir(ticket)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub butEmitirNC_Click(sender As Object, e As EventArgs) Handles butEmitirNC.Click
        Dim importeStr As String = txtImporte.Text.Replace(" ", "")
        If importeStr.EndsWith(",") Then importeStr += "00"
        Dim importe As Double = Double.Parse(importeStr)
        Dim ticket As New Ticket
        ticket.tipoFactura = EnumTipoFactura.NC
        ticket.IP = txtIP.Text
        ticket.customerName = "Consumidor final"
        Try
            ' A blank or non-numeric document number is tolerated here: the exception is swallowed
            ' and customerDocumentNumber keeps whatever value it had.
            ticket.customerDocumentNumber = CLng(txtDNI.Text)
        Catch ex As Exception

        End Try

        ticket.items = New List(Of TicketItem)
        Dim ti As New TicketItem
        ti.title = txtDescripcion.Text
        ti.quantity = 1
        ti.total = importe
        ti.alicIVA = 21
        ticket.items.Add(ti)
        Try
            printer.EmitirNC(ticket)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub butEmitirNCA_Click(sender As Object, e As EventArgs) Handles butEmitirNCA.Click
        Dim importeStr As String = txtImporte.Text.Replace(" ", "")
        If importeStr.EndsWith(",") Then importeStr += "00"
        Dim importe As Double = Double.Parse(importeStr)
        Dim ticket As New Ticket
        ticket.tipoFactura = EnumTipoFactura.NotaCreditoA
        ticket.IP = txtIP.Text
        ticket.port = CInt(txtPort.Text)
        ticket.customerName = "Consumidor final"
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.items = New List(Of TicketItem)
        Dim ti As New TicketItem
        ti.title = txtDescripcion.Text
        ti.quantity = 1
        ti.total = importe
        ti.alicIVA = 21
        ticket.items.Add(ti)
        ' Unlike the other emission handlers, this call has no Try block, so printer exceptions
        ' leave the handler uncaught.
        printer.EmitirNC(ticket)
    End Sub
    Private Function FC(importe As Double) As String
        ' Int rounds toward negative infinity before the implicit conversion to String, so 12.75
        ' gives "12" and -1.5 gives "-2".
        Dim str As String = Int(importe)
        Return str
    End Function
    Private Sub butCierreZ_Click(sender As Object, e As EventArgs) Handles butCierreZ.Click
        Dim ticket As New Ticket
        ticket.IP = txtIP.Text
        ticket.port = CInt(txtPort.Text)
        printer.CierreZ(ticket)
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With no arguments the form simply stays open for interactive testing.
        If My.Application.CommandLineArgs.Count >= 1 Then
            ' UTF-8 without a byte order mark, so the caller reads accented text as written.
            Console.OutputEncoding = New System.Text.UTF8Encoding(False)
            Try
                ' The first argument is JSON that was percent-encoded so it survives as a single
                ' command-line token. For example, "%7B%22IP%22..." is unescaped to {"IP"...
                ' before deserialization.
                Dim ticket As Ticket = JSonUtils.DeserializeObject(Of Ticket)(Uri.UnescapeDataString(My.Application.CommandLineArgs(0)))

                If String.IsNullOrEmpty(ticket.IP) Then
                    Throw New Exception("No está configurada la dirección IP de la impresora")
                End If
                ' The calling process reads Print's result from standard output, then the
                ' application closes without showing the form.
                Console.WriteLine(printer.Print(ticket, Nothing))
                Application.Exit()
            Catch ex As Exception
                ' No message box here: the caller may have no screen to dismiss it. The "ERROR:"
                ' line goes to standard output and the stack trace to the log.
                Console.Out.WriteLine("ERROR:" + ex.Message)
                Log.wl("HAS2G", ex, Nothing, 0)
                Application.Exit()
            End Try
        End If

    End Sub
    Private Sub butEmitirCambio_Click(sender As Object, e As EventArgs) Handles butEmitirCambio.Click
        Dim ticket As New Ticket
        ticket.items = New List(Of TicketItem)
        Dim ti As New TicketItem
        ti.title = txtDescripcion.Text
        ' The raw text is parsed directly as Decimal, without the space removal and trailing-comma
        ' padding used by the invoice handlers.
        ti.total = Decimal.Parse(txtImporte.Text)
        ticket.items.Add(ti)
        ticket.IP = txtIP.Text
        ticket.port = CInt(txtPort.Text)
        printer.EmitirCambio(ticket)
    End Sub

    Private Sub butEjecutarJSON_Click(sender As Object, e As EventArgs) Handles butEjecutarJSON.Click
        ' Same flow as the command-line path, but the JSON comes from the text box unescaped.
        ' Exceptions are not caught here, and the application keeps running afterwards.
        Dim ticket As Ticket = JSonUtils.DeserializeObject(Of Ticket)(txtJSON.Text)
        If String.IsNullOrEmpty(ticket.IP) Then
            Throw New Exception("No está configurada la dirección IP de la impresora")
        End If
        Console.WriteLine(printer.Print(ticket, Nothing))
    End Sub

    Private Sub butRepElect_Click(sender As Object, e As EventArgs) Handles butRepElect.Click
        ' The report range is fixed in code rather than taken from the form.
        Dim desde As Date = New Date(2020, 1, 1)
        Dim hasta As Date = New Date(2021, 3, 18)
        txtJSON.Text = printer.GetReporte(desde, hasta)
    End Sub

    Private Sub butCierreX_Click(sender As Object, e As EventArgs) Handles butCierreX.Click
        Dim ticket As New Ticket
        ticket.IP = txtIP.Text
        ticket.port = CInt(txtPort.Text)
        printer.CierreX(ticket)
    End Sub

    Public Sub InformProgress(text As String, percent As Integer) Implements IProgress.InformProgress
        ' Only the text is logged; the percent value is ignored.
        InformMsg(text)
    End Sub
    Private Sub InformMsg(line As String)
        ' The True argument appends to log.txt, relative to the working directory. The file is
        ' opened and closed on every message, so each line is flushed immediately.
        Using writer As New StreamWriter("log.txt", True)
            writer.WriteLine("[" + DateTime.Now.ToString() + "] " + line)
        End Using
    End Sub

    Private Sub butEstado_Click(sender As Object, e As EventArgs) Handles butEstado.Click
        Dim ticket As New Ticket
        ticket.IP = txtIP.Text
        ticket.port = CInt(txtPort.Text)
        ' The printer's status string is placed in the JSON box for inspection.
        txtJSON.Text = printer.Estado(ticket)
    End Sub
End Class

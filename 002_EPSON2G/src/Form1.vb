' A Windows Forms test form and command-line entry point for an Epson fiscal printer driver. When
' started with an argument, the load handler percent-decodes the first argument, parses it as a
' JSON Ticket, prints it, writes the result to the console and exits. Otherwise each button builds
' a Ticket from the text boxes (port, IP, amount, description, VAT rate, document number) and
' calls one driver operation, showing the result in lblRta or a message box. The form is passed to
' the driver's constructor and implements IProgress, whose progress text is appended to log.txt.
Imports System.IO
Imports System.Linq

Imports DriversPOSCommon

Imports EPSON2GDLL

Imports CalmeFen.Interfaces
Imports CalmeFen.Libs
' CalmeFen.Libs has an Application class too; Application here is the Windows Forms one.
Imports Application = System.Windows.Forms.Application

Public Class Form1
    Implements IProgress

    ''' <summary>
    ''' One driver instance is created with the form and shared by every handler, so all operations
    ''' go through the same object.
    ''' </summary>
    Private printer As New Epson2GPrinter(Me)

    ''' <summary>
    ''' A Z closing needs only the port, so the ticket carries nothing else.
    ''' </summary>
    Private Sub butCierreZ_Click(sender As Object, e As EventArgs) Handles butCierreZ.Click
        Dim ticket As New Ticket
        ticket.port = txtPort.Text
        printer.CierreZ(ticket)
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Command-line mode starts when there is at least one argument. Only the first
            ' argument is read.
            If My.Application.CommandLineArgs.Count >= 1 Then
                ' UTF-8 without a byte order mark, so the caller reads accented text as written.
                Console.OutputEncoding = New System.Text.UTF8Encoding(False)
                Dim myarg As String = My.Application.CommandLineArgs(0)
                ' The argument is percent-decoded before parsing, so %22 becomes a double quote
                ' and %20 a space.
                Dim cmd As String = Uri.UnescapeDataString(myarg)
                Dim ticket As Ticket = JSonUtils.DeserializeObject(Of Ticket)(cmd)
                Console.WriteLine(printer.Print(ticket, Nothing))
                ' The application ends once the result is written, so the caller gets the output
                ' and the process finishes.
                Application.Exit()
            End If
        Catch ex As Exception
            ' The error text goes to standard output so a calling process can read it.
            Console.Out.WriteLine(ex.Message)

            ' Dialogs appear only when there are no arguments, so a command-line run is not
            ' stopped by a message box. Both modes still exit after a load error.
            If My.Application.CommandLineArgs.Count = 0 Then
                MessageBox.Show(ex.Message)
                If ex.InnerException IsNot Nothing Then
                    MessageBox.Show(ex.InnerException.Message)
                End If
            End If
            Application.Exit()
        End Try
    End Sub

    Private Sub butEmitirNCB_Click(sender As Object, e As EventArgs) Handles butEmitirNCB.Click
        ' Spaces are removed, and a trailing comma gets "00", so "1 250," becomes "1250,00".
        ' Double.Parse uses the current culture, which decides whether the comma is read as the
        ' decimal separator.
        Dim monto As String = txtImporte.Text.Replace(" ", "")
        If monto.EndsWith(",") Then
            monto += "00"
        End If
        Dim dblImporte As Double = Double.Parse(monto)
        Dim ticket As New Ticket
        ticket.tipoFactura = CalmeFen.Interfaces.EnumTipoFactura.NCB
        ticket.port = txtPort.Text
        ticket.customerName = "Consumidor final"
        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.Consumidor
        ticket.customerDocumentType = EnumTipoDocumento.DNI
        ' For this credit note the DNI is optional. When the box is filled, CLng throws on
        ' non-numeric text, and that happens before the Try block.
        If Not String.IsNullOrEmpty(txtDNI.Text) Then
            ticket.customerDocumentNumber = CLng(txtDNI.Text)
        End If
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = dblImporte
        ticket.items.Add(item)
        ' The full ticket is logged as JSON before it is sent, so log.txt records what the driver
        ' received.
        InformMsg("[PrintInvoice] " + JSonUtils.SerializeObject(ticket, False))
        Try
            lblRta.Text = printer.EmitirNC(ticket).Value
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    Private Sub butEmitirNCA_Click(sender As Object, e As EventArgs) Handles butEmitirNCA.Click
        Dim monto As String = txtImporte.Text.Replace(" ", "")
        If monto.EndsWith(",") Then
            monto += "00"
        End If
        Dim dblImporte As Double = Double.Parse(monto)
        Dim ticket As New Ticket
        ticket.tipoFactura = CalmeFen.Interfaces.EnumTipoFactura.NCA
        ticket.port = txtPort.Text
        ticket.customerName = "Cliente 1"
        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.ResponsableMonotributo
        ticket.customerDocumentType = EnumTipoDocumento.CUIT
        ' This credit note always sets a CUIT. CLng on an empty or non-numeric box throws here.
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = dblImporte
        ticket.items.Add(item)
        lblRta.Text = printer.EmitirNC(ticket).Value
    End Sub

    Private Sub butEmitir_Click(sender As Object, e As EventArgs) Handles butEmitir.Click
        Dim monto As String = txtImporte.Text.Replace(" ", "")
        If monto.EndsWith(",") Then
            monto += "00"
        End If
        Dim dblImporte As Double = Double.Parse(monto)
        Dim ticket As New Ticket
        ticket.tipoFactura = CalmeFen.Interfaces.EnumTipoFactura.TicketLetraB
        ticket.port = txtPort.Text
        ' Unlike the other sale handlers, this ticket also carries the IP from the form.
        ticket.IP = txtIP.Text
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = dblImporte
        item.alicIVA = txtIVA.Text
        ticket.items.Add(item)
        Try
            ' Emitir is called through the DriverAbstract type. DirectCast succeeds only if the
            ' driver's class derives from it.
            lblRta.Text = DirectCast(printer, DriverAbstract).Emitir(ticket).Value
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub butEmitirTFA_Click(sender As Object, e As EventArgs) Handles butEmitirTFA.Click
        Dim monto As String = txtImporte.Text.Replace(" ", "")
        If monto.EndsWith(",") Then
            monto += "00"
        End If
        Dim dblImporte As Double = Double.Parse(monto)
        Dim ticket As New Ticket
        ticket.tipoFactura = CalmeFen.Interfaces.EnumTipoFactura.TicketLetraA
        ticket.port = txtPort.Text
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = dblImporte
        item.alicIVA = txtIVA.Text
        ticket.customerName = "Cliente"
        ticket.customerDocumentNumber = 20256750016
        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.ResponsableMonotributo
        ticket.customerDocumentType = EnumTipoDocumento.CUIT
        ticket.items.Add(item)

        ' A perception line is added only when a title is entered. Its amount is taken from the
        ' text box as typed.
        If Not String.IsNullOrEmpty(txtPerceptionTitle.Text) Then
            ticket.perceptions = New List(Of TicketPerception)
            Dim perception As New TicketPerception
            perception.title = txtPerceptionTitle.Text
            perception.amount = txtPerceptionAmount.Text
            ticket.perceptions.Add(perception)
        End If

        lblRta.Text = DirectCast(printer, DriverAbstract).Emitir(ticket).Value
    End Sub


    ''' <summary>
    ''' A B invoice with a fixed DNI customer and consumer VAT status, sent through the same Emitir
    ''' path.
    ''' </summary>
    Private Sub butEmitirContinuo_Click(sender As Object, e As EventArgs)
        Dim monto As String = txtImporte.Text.Replace(" ", "")
        If monto.EndsWith(",") Then
            monto += "00"
        End If
        Dim dblImporte As Double = Double.Parse(monto)
        Dim ticket As New Ticket
        ticket.tipoFactura = CalmeFen.Interfaces.EnumTipoFactura.FacturaB
        ticket.port = txtPort.Text
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = dblImporte
        ticket.customerName = "Cliente"
        ticket.customerDocumentNumber = 25675002
        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.Consumidor
        ticket.customerDocumentType = EnumTipoDocumento.DNI
        ticket.items.Add(item)
        lblRta.Text = DirectCast(printer, DriverAbstract).Emitir(ticket).Value
    End Sub

    Private Sub butStatus_Click(sender As Object, e As EventArgs) Handles butStatus.Click
        Dim tickek As New Ticket
        tickek.port = txtPort.Text
        tickek.IP = txtIP.Text
        ' Estado returns text, which is shown as is.
        MessageBox.Show(printer.Estado(tickek))
    End Sub

    ''' <summary>
    ''' Converts a decimal to text with a point as separator and at least one decimal place: 12
    ''' gives "12.0", and 12,5 gives "12.5".
    ''' </summary>
    Private Function FormatDecimal(d As Decimal) As String
        Dim dblAsTxt As String = d.ToString().Replace(",", ".")
        If Not dblAsTxt.Contains(".") Then
            dblAsTxt += ".0"
        End If
        Return dblAsTxt
    End Function

    Private Sub butEmitirCambio_Click(sender As Object, e As EventArgs) Handles butEmitirCambio.Click
        Dim ticket As New Ticket
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        ' These values are parsed directly, without the space removal or comma padding used by the
        ' other handlers.
        item.total = Decimal.Parse(txtImporte.Text)
        item.alicIVA = Decimal.Parse(txtIVA.Text)
        item.quantity = 1
        ticket.items.Add(item)
        ticket.port = txtPort.Text
        printer.EmitirCambio(ticket)
    End Sub

    ''' <summary>
    ''' Gives the perception as a percentage of the items' subtotal sum: a perception of 3 over
    ''' subtotals totalling 150 gives 300 / 150 = 2. A subtotal sum of zero throws
    ''' DivideByZeroException.
    ''' </summary>
    Private Function ObtenerPorcentajePercepcion(ticket As Ticket, perception As Decimal) As Decimal
        Dim percentage As Decimal = perception * 100
        Return percentage / ticket.items.Sum(Function(i) i.subtotal)
    End Function

    ''' <summary>
    ''' Appends a timestamped line to log.txt in the working directory. Write errors are swallowed
    ''' so logging never interrupts a print.
    ''' </summary>
    Private Sub InformMsg(ByVal line As String)
        Try
            Using sw As New StreamWriter("./log.txt", True) ' append
                sw.WriteLine("[" + Date.Now.ToString + "] " + line)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Private Sub butEjecutarJSON_Click(sender As Object, e As EventArgs) Handles butEjecutarJSON.Click
        InformMsg("[PrintInvoice] parse json")
        ' The JSON box takes the same Ticket format as the command-line argument, without
        ' percent-encoding.
        Dim ticket As Ticket = JSonUtils.DeserializeObject(Of Ticket)(txtJSON.Text)
        InformMsg("[PrintInvoice] parse ok")
        Console.WriteLine(printer.Print(ticket, Nothing))
    End Sub

    Private Sub butReporttes_Click(sender As Object, e As EventArgs) Handles butReporttes.Click
        Dim tickek As New Ticket
        tickek.port = txtPort.Text
        ' The report object is serialized back into the JSON box for inspection.
        txtJSON.Text = JSonUtils.SerializeObject(printer.ReporteElectronico(tickek), False)
    End Sub

    ''' <summary>
    ''' The percent value is ignored; only the text is logged.
    ''' </summary>
    Public Sub InformProgress(text As String, percent As Integer) Implements IProgress.InformProgress
        InformMsg(text)
    End Sub

    Private Sub lblDesc_Click(sender As Object, e As EventArgs) Handles lblDesc.Click

    End Sub
End Class

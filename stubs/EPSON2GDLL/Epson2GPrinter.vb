' Stand-in for the Epson second generation fiscal printer library (EPSON2GDLL.Epson2GPrinter) that
' 002_EPSON2G drives; only the members it calls. It inherits DriverAbstract, so Emitir validates
' the ticket as the real driver does. There is no printer: the printer at an IP (or port) is a
' folder under the temp folder, where contadores.txt keeps the last number of each document type
' and diario.txt the journal of what was printed. Nothing is written to standard output.
Imports System.IO
Imports DriversPOSCommon
Imports CalmeFen.Interfaces

Public Class Epson2GPrinter
    Inherits DriverAbstract

    Public Sub New(progress As IProgress)
        MyBase.New(progress)
    End Sub

    Public Overrides Sub ValidateComponent()
    End Sub

    ''' <summary>Reports first, then credit notes and change slips; every other type goes through Emitir.</summary>
    Public Overrides Function Print(ticket As Ticket, Optional argModel As String = Nothing) As Integer?
        Select Case ticket.reporte
            Case "Z"
                CierreZ(ticket)
                Return 1
            Case "X"
                CierreX(ticket)
                Return 1
            Case "E"
                Dim resp As DriverResponse = ReporteElectronico(ticket)
                If Not resp.Ok Then Throw New Exception(resp.ErrorMessage)
                Return 1
        End Select
        Select Case ticket.tipoFactura
            Case EnumTipoFactura.NotaCreditoA, EnumTipoFactura.NotaCreditoB, EnumTipoFactura.TiqueNotaDeCreditoA, EnumTipoFactura.TiqueNotaDeCreditoB
                Return EmitirNC(ticket)
            Case EnumTipoFactura.Cambio
                Return EmitirCambio(ticket)
        End Select
        Return Emitir(ticket)
    End Function

    Public Overrides Function EmitirTicket(ticket As Ticket) As Integer?
        InformMsg("Imprimiendo comprobante " & ticket.tipoFactura.ToString())
        Dim lineas As New List(Of String)
        If ticket.customerDocumentNumber.HasValue Then lineas.Add("Cliente: " & ticket.customerName & " " & ticket.customerDocumentType.ToString() & " " & ticket.customerDocumentNumber & " " & ticket.customerTipoResponsabilidadIVA.ToString())
        If Not String.IsNullOrEmpty(ticket.comprobanteAsociado) Then lineas.Add("Comprobante asociado: " & ticket.comprobanteAsociado)
        For Each item As TicketItem In ticket.items
            lineas.Add(item.title & " " & item.quantity & " x " & item.total.ToString("0.00") & " (" & item.alicIVA & "%)")
        Next
        If ticket.perceptions IsNot Nothing Then
            For Each p As TicketPerception In ticket.perceptions
                lineas.Add(p.title & " " & p.amount.ToString("0.00"))
            Next
        End If
        lineas.Add("Total " & ticket.total.ToString("0.00"))
        Return Cerrar(ticket, CInt(ticket.tipoFactura).ToString(), lineas)
    End Function

    Public Overrides Function EmitirNC(ticket As Ticket) As Integer?
        Return Emitir(ticket)
    End Function

    ''' <summary>A non-fiscal slip with one line per item.</summary>
    Public Overrides Function EmitirCambio(ticket As Ticket) As Integer?
        Return Cerrar(ticket, "NO_FISCAL", ticket.items.Select(Function(i) i.title & " x " & i.quantity).ToList())
    End Function

    Public Overrides Sub CierreZ(ticket As Ticket)
        Cerrar(ticket, "Z", New List(Of String))
    End Sub

    Public Overrides Sub CierreX(ticket As Ticket)
        Cerrar(ticket, "X", New List(Of String))
    End Sub

    ''' <summary>Copies the journal to reporte.txt in ticket.localFolder (the printer's folder when not given).</summary>
    Public Overrides Function ReporteElectronico(ticket As Ticket) As DriverResponse
        Dim carpeta As String = Impresora(ticket)
        Dim diario As String = Path.Combine(carpeta, "diario.txt")
        If Not File.Exists(diario) Then Return New DriverResponse With {.Ok = False, .ErrorMessage = "La impresora no tiene comprobantes"}
        File.Copy(diario, Path.Combine(If(ticket.localFolder, carpeta), "reporte.txt"), True)
        Return New DriverResponse With {.Ok = True}
    End Function

    Public Overrides Function Estado(ticket As Ticket) As String
        Dim contadores As Dictionary(Of String, Integer) = LeerContadores(Impresora(ticket))
        Return "Impresora " & Impresora(ticket) & vbCrLf & String.Join(vbCrLf, contadores.Select(Function(c) "Último " & c.Key & " =[" & c.Value & "]"))
    End Function

    ''' <summary>The folder of the printer at ticket.IP, or at ticket.port when there is no IP.</summary>
    Private Function Impresora(ticket As Ticket) As String
        If String.IsNullOrEmpty(ticket.IP) AndAlso ticket.port = 0 Then Throw New Exception("Error de apertura: no se indicó puerto ni dirección de la impresora")
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "EPSON2GDLL", If(String.IsNullOrEmpty(ticket.IP), "puerto" & ticket.port, ticket.IP.Replace(":", "_")))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>Gives the document the next number of its type and writes it to the journal.</summary>
    Private Function Cerrar(ticket As Ticket, tipo As String, lineas As List(Of String)) As Integer
        Dim carpeta As String = Impresora(ticket)
        Dim contadores As Dictionary(Of String, Integer) = LeerContadores(carpeta)
        Dim numero As Integer = If(contadores.ContainsKey(tipo), contadores(tipo), 0) + 1
        contadores(tipo) = numero
        File.WriteAllLines(Path.Combine(carpeta, "contadores.txt"), contadores.Select(Function(c) c.Key & "=" & c.Value))
        File.AppendAllText(Path.Combine(carpeta, "diario.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & tipo & " " & numero & vbLf & String.Join(vbLf, lineas) & vbLf & vbLf)
        InformMsg("Comprobante " & tipo & " número " & numero)
        Return numero
    End Function

    Private Function LeerContadores(carpeta As String) As Dictionary(Of String, Integer)
        Dim contadores As New Dictionary(Of String, Integer)
        Dim archivo As String = Path.Combine(carpeta, "contadores.txt")
        If File.Exists(archivo) Then
            For Each linea As String In File.ReadAllLines(archivo)
                contadores(linea.Split("="c)(0)) = CInt(linea.Split("="c)(1))
            Next
        End If
        Return contadores
    End Function
End Class

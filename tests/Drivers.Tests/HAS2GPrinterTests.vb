Imports CalmeFen.Interfaces
Imports DriversPOSCommon
Imports HAS2GDLL
Imports Xunit

Public Class HAS2GPrinterTests
    ''' <summary>
    ''' Builds a one-item ticket of the given type aimed at the loopback address; the port is left
    ''' unset.
    ''' </summary>
    Private Shared Function NuevoTicket(tipo As EnumTipoFactura) As Ticket
        Return New Ticket With {.tipoFactura = tipo, .IP = "127.0.0.1",
            .items = New List(Of TicketItem) From {New TicketItem With {.title = "Yerba", .quantity = 1, .total = 121, .alicIVA = 21}}}
    End Function

    <Fact>
    Public Sub PrintsACreditNoteAndReturnsItsNumber()
        Assert.True(New HAS2GPrinter(Nothing).Print(NuevoTicket(EnumTipoFactura.NotaCredito_Reembolso_B)) > 0)
    End Sub

    <Fact>
    Public Sub PrintsACierreZ()
        ' A Z report returns exactly 1 rather than a ticket number.
        Assert.Equal(1, New HAS2GPrinter(Nothing).Print(New Ticket With {.reporte = "Z", .IP = "127.0.0.1"}).Value)
    End Sub

    <Fact>
    Public Sub PrintsAChangeSlipAndReturnsItsNumber()
        Assert.True(New HAS2GPrinter(Nothing).Print(NuevoTicket(EnumTipoFactura.Cambio)) > 0)
    End Sub
End Class

' Drives a fiscal printer through the shared ofh object, turning each Ticket into printer
' commands. Print routes a ticket by its report code, then by its invoice type, to a daily
' closing, an electronic report export, a credit note, an exchange slip, or the base class's
' Emitir. Each printing path calls Connect with the ticket's IP and port, opens a document, sends
' lines, and closes it to read back the receipt number. Progress text is reported through
' InformMsg, and printer status events become messages in ofh_eventoImpresora. GetReporte does not
' call Connect, so it works only on a connection that an earlier call has opened on ofh.
Imports System.Text
Imports hfl.argentina
Imports DriversPOSCommon
Imports CalmeFen.Interfaces
Imports CalmeFen.Libs

Public Class HAS2GPrinter
    Inherits DriverAbstract
    ''' <summary>
    ''' Declared WithEvents so ofh_eventoImpresora receives its eventoImpresora events; every method
    ''' here uses this one instance, so a connection opened by Connect stays in effect for the calls
    ''' that follow.
    ''' </summary>
    Private WithEvents ofh As HasarImpresoraFiscalRG3561

    Public Sub New(progress As IProgress)
        MyBase.New(progress)
        ofh = New HasarImpresoraFiscalRG3561()
    End Sub

    ''' <summary>
    ''' Builds a fresh printer object, so a library that cannot be loaded fails here with an
    ''' exception; assigning a new instance also drops any connection held by the previous one and
    ''' moves the event handler onto the new one.
    ''' </summary>
    Public Overrides Sub ValidateComponent()
        ofh = New HasarImpresoraFiscalRG3561()
        Return
    End Sub

    ''' <summary>
    ''' Report codes are checked before the invoice type, so a ticket with reporte "Z", "X" or "E"
    ''' never prints an invoice; these report paths return 1 rather than a receipt number.
    ''' </summary>
    Public Overrides Function Print(ByVal ticket As Ticket, Optional ByVal argModel As String = Nothing) As Integer?
        If ticket.reporte = "Z" Then
            CierreZ(ticket)
            Return 1
        End If
        If ticket.reporte = "X" Then
            CierreX(ticket)
            Return 1
        End If
        If ticket.reporte = "E" Then
            Dim resp As DriverResponse = ReporteElectronico(ticket)
            If resp.Ok Then
                Return 1
            Else
                ' A failed electronic report is raised as an exception carrying the response's
                ' error message instead of being returned.
                Throw New Exception(resp.ErrorMessage)
            End If
        End If
        ' Both refund credit-note types go to EmitirNC, which in this class just calls
        ' MyBase.Emitir, so they end up where the default path does.
        If ticket.tipoFactura = EnumTipoFactura.NotaCredito_Reembolso_B OrElse ticket.tipoFactura = EnumTipoFactura.NotaCredito_Reembolso_A Then
            Return EmitirNC(ticket)
        End If

        If ticket.tipoFactura = EnumTipoFactura.Cambio Then
            Return EmitirCambio(ticket)
        End If

        Return MyBase.Emitir(ticket)
    End Function

    ''' <summary>
    ''' REPORTE_Z is passed to CerrarJornadaFiscal, while CierreX passes REPORTE_X.
    ''' </summary>
    Public Overrides Sub CierreZ(ByVal ticket As Ticket)
        Connect(ticket)
        ofh.CerrarJornadaFiscal(hfl.argentina.HasarImpresoraFiscalRG3561.TipoReporte.REPORTE_Z)
    End Sub

    Public Overrides Sub CierreX(ByVal ticket As Ticket)
        Connect(ticket)
        ofh.CerrarJornadaFiscal(hfl.argentina.HasarImpresoraFiscalRG3561.TipoReporte.REPORTE_X)
    End Sub

    Public Overrides Function EmitirCambio(ByVal ticket As Ticket) As Integer?
        InformMsg("Conectando a la impresora...")
        Connect(ticket)
        InformMsg("Conexión exitosa")
        ' The printer object is told to log to this file before the document is opened.
        ofh.archivoRegistro("c:\logs\DLL2G.log")
        Try
            ' If opening fails, the reset helper checks status, cancels and reopens; if that also
            ' fails, the original exception propagates and nothing is printed.
            ofh.AbrirDocumento(HasarImpresoraFiscalRG3561.TiposComprobante.GENERICO)
        Catch exc As Exception
            'Intentar reestablecimiento de impresora
            IntentarReestablecimientoDeImpresora(ofh, ticket, exc)
        End Try
        Dim atributos As New Hasar_Funcs.AtributosDeTexto
        For Each item In ticket.items
            ' Each line holds the item's title and its subtotal, formatted with FormatCurrency in
            ' the current culture.
            ofh.ImprimirTextoGenerico(atributos, item.title & " " & FormatCurrency(item.subtotal))
        Next
        ' The slip's number, as EmitirTicket returns the receipt's.
        Return ofh.CerrarDocumento().getNumeroComprobante
    End Function

    ''' <summary>
    ''' Steps run in this order: connect, send customer data, open the document, optional deposit
    ''' banner, trailer lines, items with their discounts, perceptions, internal taxes, a single
    ''' payment for the accumulated total, then close and return the receipt number.
    ''' </summary>
    Public Overrides Function EmitirTicket(ByVal ticket As Ticket) As Integer?
        InformMsg("Conectando a la impresora...")
        Connect(ticket)
        InformMsg("Conexión exitosa")
        CargarDatosDeClienteEnTicket(ticket)
        InformMsg("Determinando tipo de comprobante...")
        Dim tipoDoc As hfl.argentina.HasarImpresoraFiscalRG3561.TiposComprobante = TipoFacturaToTipoDocumentoHasar(ticket.tipoFactura)

        InformMsg("Abriendo documento, de tipo " & tipoDoc & "...")
        ' Accumulates the IVA-inclusive amounts of items, perceptions and internal taxes, so that
        ' the single payment can cover the whole document.
        Dim total As Decimal = 0
        Try
            ofh.AbrirDocumento(tipoDoc)
        Catch ex As HasarException
            ' A HasarException whose message starts with POS_DOCUMENT_BEYOND_FISCAL_DAY becomes
            ' CierreZRequeridoException, telling the caller a Z closing is needed; other
            ' HasarExceptions are rethrown unchanged and never reach the reset path below.
            If ex.Message.StartsWith("POS_DOCUMENT_BEYOND_FISCAL_DAY") Then
                Throw New CierreZRequeridoException
            Else
                Throw
            End If
        Catch exc As Exception
            'Critical issue
            InformMsg("Error abriendo documento: " & exc.Message)
            'Intentar reestablecimiento de impresora
            IntentarReestablecimientoDeImpresora(ofh, ticket, exc)
        End Try

        ' For a deposit ticket, a centered banner is printed between two blank lines as fiscal
        ' text.
        If ticket.esSeña Then
            Dim atributos As New Hasar_Funcs.AtributosDeTexto
            atributos.setCentrado(True)
            InformMsg("Es seña")
            ofh.ImprimirTextoFiscal(atributos, " ")
            ofh.ImprimirTextoFiscal(atributos, "----------SEÑA----------")
            ofh.ImprimirTextoFiscal(atributos, " ")
        End If

        ' Any failure while printing the trailer lines is only reported, and the ticket goes on to
        ' the items.
        Try
            InformMsg("Estableciendo cola")
            Dim atributos As New Hasar_Funcs.AtributosDeTexto
            atributos.setCentrado(False)
            ofh.ImprimirTextoFiscal(atributos, "Vendedor: " & ticket.sellerName)
            If ticket.tipoFactura = EnumTipoFactura.Factura_B Or ticket.tipoFactura = EnumTipoFactura.NotaCredito_Reembolso_B Or ticket.tipoFactura = EnumTipoFactura.Tique_Factura_B Then
                ' Sums IVA per item as subtotal times rate over 100; for example, 100 at 21 and 50
                ' at 10.5 give 21 + 5.25 = 26.25.
                Dim sumIvas As Decimal = ticket.items.Sum(Function(item) item.subtotal * (item.alicIVA / 100))
                ofh.ImprimirTextoFiscal(atributos, "IVA Total: " & FormatCurrency(sumIvas), HasarImpresoraFiscalRG3561.ModosDeDisplay.DISPLAY_NO)
            Else
                'Rellenar
                ofh.ImprimirTextoFiscal(atributos, "-", HasarImpresoraFiscalRG3561.ModosDeDisplay.DISPLAY_NO)
            End If
            ofh.ImprimirTextoFiscal(atributos, "Gracias por su compra!", HasarImpresoraFiscalRG3561.ModosDeDisplay.DISPLAY_NO)
        Catch ex As Exception
            InformMsg("Error al establecer cola: " & ex.Message)
        End Try


        InformMsg("Imprimiento items...")
        Dim cont As Integer = 1
        For Each item In ticket.items
            InformMsg("Imprimiento item " & cont & "...")
            ' An empty title is replaced on the caller's item itself, so the change stays on the
            ' ticket after this call.
            If String.IsNullOrEmpty(item.title) Then
                item.title = "Sin título"
            End If
            ' Title cut to 20 characters; the unit price is the undiscounted subtotal divided by
            ' quantity and then raised by IVA, so 200 for 2 units at 21% is sent as 100 × 1.21 =
            ' 121.
            ofh.ImprimirItem(StringUtils.Left(item.title, 20),
                         item.quantity,
                         (item.subtotalWithoutDiscount / item.quantity) * (1 + (item.alicIVA / 100)),
                         HasarImpresoraFiscalRG3561.CondicionesIVA.GRAVADO,
                         item.alicIVA,
                         HasarImpresoraFiscalRG3561.ModosDeMonto.MODO_SUMA_MONTO,
                         HasarImpresoraFiscalRG3561.ModosDeImpuestosInternos.II_VARIABLE_PORCENTUAL,
                         0,
                         HasarImpresoraFiscalRG3561.ModosDeDisplay.DISPLAY_NO,
                         HasarImpresoraFiscalRG3561.ModosDePrecio.MODO_PRECIO_TOTAL,
                         1,
                         "7791234500001",
                         "00001",
                         HasarImpresoraFiscalRG3561.UnidadesMedida.UNIDAD)
            ' Adds the discounted subtotal plus IVA, so subtotal 180 at 21% adds 217.8; the item
            ' line is printed at the undiscounted price, and the discount line below takes the
            ' difference off.
            total = total + (item.subtotal * (1 + (item.alicIVA / 100)))
            cont = cont + 1

            'Imprimiendo descuentos
            If item.totalDiscount > 0 Then
                ' Rounded to one decimal, so a discount of 20 on 200 shows as "10" and one third
                ' shows as "33.3"; the "##.##" format drops a leading zero, so 0.5 prints as ".5".
                Dim percentage As Decimal = Math.Round(item.totalDiscount / item.totalWithoutDiscount * 100, 1)
                ofh.ImprimirDescuentoItem("Descuento especial " & percentage.ToString("##.##") & "%", item.totalDiscount, HasarImpresoraFiscalRG3561.ModosDeDisplay.DISPLAY_SI, HasarImpresoraFiscalRG3561.ModosDePrecio.MODO_PRECIO_TOTAL)
            End If
        Next

        'Imprimiendo impuestos
        If ticket.perceptions IsNot Nothing Then
            For Each perception In ticket.perceptions
                ' Each perception uses the running total as its base before being added, so the
                ' base for a second perception includes the first; with a total of 121 and
                ' perceptions of 3 and 2, the bases are 121 and 124 and the total reaches 126.
                ofh.ImprimirOtrosTributos(HasarImpresoraFiscalRG3561.TiposTributos.PERCEPCION_IIBB, perception.title, CType(total, Double), perception.amount)
                total = total + perception.amount
            Next
        End If
        If ticket.impuestosInternos > 0 Then
            ' Internal taxes use ticket.neto as their base, not the running total, and are added
            ' to the payment.
            ofh.ImprimirOtrosTributos(HasarImpresoraFiscalRG3561.TiposTributos.IMPUESTOS_INTERNOS, "Impuestos internos", ticket.neto, ticket.impuestosInternos)
            total = total + ticket.impuestosInternos
        End If

        'Imprimiendo pagos
        InformMsg("Imprimiento pago... ")
        ' One payment for the full accumulated total, converted to Double for the printer call.
        ofh.ImprimirPago("Pago", CType(total, Double), HasarImpresoraFiscalRG3561.ModosDePago.PAGAR)

        InformMsg("Cerrando documento...")
        Dim nroComprobante As Integer = ofh.CerrarDocumento().getNumeroComprobante
        InformMsg("Ticket impreso con número " & nroComprobante)
        Return nroComprobante
    End Function

    ''' <summary>
    ''' Cleans the name with NombreDeClienteSeguro, replaces an empty address with a single space
    ''' and a missing document number with 0, writing these changes back into the ticket, and then
    ''' sends the data to the printer.
    ''' </summary>
    Private Sub CargarDatosDeClienteEnTicket(ByVal ticket As Ticket)
        InformMsg("Enviando datos del cliente...")
        NombreDeClienteSeguro(ticket)
        Dim domicilio As String = ticket.customerAddress
        If String.IsNullOrEmpty(ticket.customerAddress) Then domicilio = " "
        If Not ticket.customerDocumentNumber.HasValue Then ticket.customerDocumentNumber = 0
        Try
            ofh.CargarDatosCliente(ticket.customerName, ticket.customerDocumentNumber, TipoResponsabilidadIVAToTipoResponsabilidadIVAHasar(ticket.customerTipoResponsabilidadIVA), TipoDocumentoToTipoDocumentoHasar(ticket.customerDocumentType), domicilio, "", "", "")
        Catch exc As Exception
            ' VB does not interpret escapes, so "\n" appears in the message as the two characters
            ' backslash and n, not as a line break.
            InformMsg("Error al enviar datos del cliente. " & exc.Message & "\nReintentando...")
            ' Retry path: status query, a cancel whose failure is ignored, then one more attempt
            ' whose failure propagates to EmitirTicket.
            ofh.ConsultarEstado()
            Try
                ofh.Cancelar()
            Catch exc2 As Exception
                'Do nothing
            End Try
            ofh.CargarDatosCliente(ticket.customerName, ticket.customerDocumentNumber, TipoResponsabilidadIVAToTipoResponsabilidadIVAHasar(ticket.customerTipoResponsabilidadIVA), TipoDocumentoToTipoDocumentoHasar(ticket.customerDocumentType), domicilio, "", "", "")
        End Try
    End Sub

    Private Sub NombreDeClienteSeguro(ByVal ticket As Ticket)
        ' An empty name gets a default, and every name is cut to 20 characters.
        If String.IsNullOrEmpty(ticket.customerName) Then ticket.customerName = "Cliente no especificado"
        ticket.customerName = Left(ticket.customerName, 20)
    End Sub

    ''' <summary>
    ''' The ofh parameter hides the field of the same name, and callers pass the field itself. Any
    ''' failure during status, cancel or reopen is swallowed, and the exception that started the
    ''' reset is thrown instead. The reopen uses the type mapped from ticket.tipoFactura.
    ''' </summary>
    Private Sub IntentarReestablecimientoDeImpresora(ByVal ofh As hfl.argentina.HasarImpresoraFiscalRG3561, ByVal ticket As Ticket, ByVal excepcionOriginal As Exception)
        'Critical issue
        Try
            InformMsg("Consultando estado...")
            ofh.ConsultarEstado()
            InformMsg("Cancelando...")
            ofh.Cancelar()
            InformMsg("Volviendo a abrir documento...")
            ofh.AbrirDocumento(TipoFacturaToTipoDocumentoHasar(ticket.tipoFactura))
            InformMsg("Documento abierto (en el reintento)")
        Catch exc As Exception
            Throw excepcionOriginal
        End Try
    End Sub

    Private Sub Connect(ByVal ticket As Ticket)
        ' Port 0 means no port was given, so the IP-only overload of conectar is used. Each branch
        ' tries a second time after a failure, and a second failure propagates.
        If ticket.port = 0 Then
            Try
                ofh.conectar(ticket.IP)
            Catch exc As Exception
                ofh.conectar(ticket.IP)
            End Try
        Else
            Try
                ofh.conectar(ticket.IP, ticket.port)
            Catch exc As Exception
                ofh.conectar(ticket.IP, ticket.port)
            End Try
        End If
    End Sub

    Public Overrides Function EmitirNC(ByVal ticket As Ticket) As Integer?
        Return MyBase.Emitir(ticket)
    End Function

    ''' <summary>
    ''' Maps the five known IVA conditions one to one; any other value throws, so the customer data
    ''' is never sent.
    ''' </summary>
    Private Function TipoResponsabilidadIVAToTipoResponsabilidadIVAHasar(customerTipoResponsabilidadIVA As EnumCondicionIVA) As HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente
        Select Case customerTipoResponsabilidadIVA
            Case EnumCondicionIVA.Exento
                Return HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente.RESPONSABLE_EXENTO
            Case EnumCondicionIVA.ConsumidorFinal
                Return HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente.CONSUMIDOR_FINAL
            Case EnumCondicionIVA.Responsable_Inscripto
                Return HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente.RESPONSABLE_INSCRIPTO
            Case EnumCondicionIVA.Responsable_Monotributo
                Return HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente.RESPONSABLE_MONOTRIBUTO
            Case EnumCondicionIVA.No_Responsable
                Return HasarImpresoraFiscalRG3561.TiposDeResponsabilidadesCliente.NO_RESPONSABLE
            Case Else
                Throw New Exception("Condición de impuesto desconocido " & customerTipoResponsabilidadIVA)
        End Select
    End Function

    Private Function TipoDocumentoToTipoDocumentoHasar(customerDocumentType As EnumTipoDocumento?) As hfl.argentina.HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente
        ' A missing document type maps to TIPO_NINGUNO; a value outside the four known types
        ' throws.
        If Not customerDocumentType.HasValue Then
            Return HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente.TIPO_NINGUNO
        ElseIf customerDocumentType = EnumTipoDocumento.DNI Then
            Return HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente.TIPO_DNI
        ElseIf customerDocumentType = EnumTipoDocumento.CUIT Then
            Return HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente.TIPO_CUIT
        ElseIf customerDocumentType = EnumTipoDocumento.CUIL Then
            Return HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente.TIPO_CUIL
        ElseIf customerDocumentType = EnumTipoDocumento.Pasaporte Then
            Return HasarImpresoraFiscalRG3561.TiposDeDocumentoCliente.TIPO_PASAPORTE
        Else
            Throw New Exception("Tipo de Documento desconocido " & customerDocumentType.Value)
        End If
    End Function

    ''' <summary>
    ''' Types with no case here, Cambio among them, map to NO_DOCUMENTO instead of throwing.
    ''' </summary>
    Private Function TipoFacturaToTipoDocumentoHasar(ByVal tipoFactura As EnumTipoFactura) As hfl.argentina.HasarImpresoraFiscalRG3561.TiposComprobante
        Select Case tipoFactura
            Case EnumTipoFactura.Factura_A
                Return HasarImpresoraFiscalRG3561.TiposComprobante.FACTURA_A
            Case EnumTipoFactura.Factura_B
                Return HasarImpresoraFiscalRG3561.TiposComprobante.FACTURA_B
            Case EnumTipoFactura.Tique_Factura_A
                Return HasarImpresoraFiscalRG3561.TiposComprobante.TIQUE_FACTURA_A
            Case EnumTipoFactura.Tique_Factura_B
                Return HasarImpresoraFiscalRG3561.TiposComprobante.TIQUE_FACTURA_B
            Case EnumTipoFactura.NotaCredito_Reembolso_A
                Return HasarImpresoraFiscalRG3561.TiposComprobante.TIQUE_NOTA_CREDITO_A
            Case EnumTipoFactura.NotaCredito_Reembolso_B
                Return HasarImpresoraFiscalRG3561.TiposComprobante.TIQUE_NOTA_CREDITO_B
            Case EnumTipoFactura.NotaCredito_A
                Return HasarImpresoraFiscalRG3561.TiposComprobante.NOTA_DE_CREDITO_A
            Case EnumTipoFactura.NotaCredito_B
                Return HasarImpresoraFiscalRG3561.TiposComprobante.NOTA_DE_CREDITO_B
            Case Else
                Return HasarImpresoraFiscalRG3561.TiposComprobante.NO_DOCUMENTO
        End Select
    End Function

    ''' <summary>
    ''' Only one message is reported per event, chosen in this priority: no paper, busy, offline,
    ''' cover open; anything else gets the generic error text.
    ''' </summary>
    Private Sub ofh_eventoImpresora(printer As hfl.argentina.Estados_Fiscales_RG3561.EstadoImpresora) Handles ofh.eventoImpresora
        If printer.getFaltaPapelReceipt() Then
            InformMsg("Problemas imprimiendo: Falta papel")
        ElseIf printer.getImpresoraOcupada() Then
            InformMsg("Problemas imprimiendo: Impresora ocupada")
        ElseIf printer.getImpresoraOffLine() Then
            InformMsg("Problemas imprimiendo: Impresora offline")
        ElseIf printer.getTapaAbierta() Then
            InformMsg("Problemas imprimiendo: Tapa abierta")
        Else
            InformMsg("Problemas imprimiendo: Error de la impresora")
        End If
    End Sub

    ''' <summary>
    ''' Appends the first block and each block after it as one line while the block identifier is
    ''' BLOQUE_INFORMACION, stopping at the first other identifier; if the first block is not an
    ''' information block, an empty string is returned.
    ''' </summary>
    Public Function GetReporte(ByVal desde As Date, ByVal hasta As Date) As String

        Dim s As New StringBuilder
        Dim resp As HasarImpresoraFiscalRG3561.RespuestaObtenerPrimerBloqueReporteElectronico = ofh.ObtenerPrimerBloqueReporteElectronico(desde, hasta, HasarImpresoraFiscalRG3561.TiposReporteAFIP.REPORTE_ELECTRONICO)
        If resp.getRegistro = HasarImpresoraFiscalRG3561.IdentificadorBloque.BLOQUE_INFORMACION Then
            s.AppendLine(resp.getInformacion())
            Dim sigResp As HasarImpresoraFiscalRG3561.RespuestaObtenerSiguienteBloqueReporteElectronico = ofh.ObtenerSiguienteBloqueReporteElectronico
            Do While sigResp.getRegistro = HasarImpresoraFiscalRG3561.IdentificadorBloque.BLOQUE_INFORMACION
                s.AppendLine(sigResp.getInformacion())
                sigResp = ofh.ObtenerSiguienteBloqueReporteElectronico
            Loop
        End If
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Runs getaudar.exe in ticket.localFolder to export the electronic report for the date range,
    ''' passing the IP, the port when it is not 0, XML output, and the two dates as yyMMdd.
    ''' </summary>
    Public Overrides Function ReporteElectronico(ByVal ticket As Ticket) As DriverResponse
        ' getaudar.exe is taken from the program's folder, where Windows looks first; Mono looks
        ' only in PATH.
        Dim startInfo As New ProcessStartInfo With {
            .FileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "getaudar.exe"),
            .WorkingDirectory = ticket.localFolder}
        ' Quotes are stripped from the IP so that it cannot break out of its own quoted argument.
        Dim args As String = " -p """ & Replace(ticket.IP, """", "") & """"
        If ticket.port <> 0 Then args = args & " -r " & ticket.port.ToString
        args = args & " -i xml -a " & ticket.fechaDesde.ToString("yyMMdd") & " " & ticket.fechaHasta.ToString("yyMMdd")
        startInfo.Arguments = args
        Dim p As New Process() With {
            .StartInfo = startInfo}
        ' These are set after StartInfo is assigned but before Start, which works because p holds
        ' the same object; capturing output requires UseShellExecute to be False.
        startInfo.RedirectStandardOutput = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True

        Try
            p.Start()
        Catch ex As Exception
            Throw New Exception("Error al ejecutar (" & startInfo.FileName & " " & startInfo.Arguments & ")", ex)
        End Try
        ' Read before waiting, so a long output cannot fill the pipe and block the tool.
        Dim output As String = p.StandardOutput.ReadToEnd
        p.WaitForExit()

        ' Failure is detected only by the word "error" in the output, ignoring case; the exit code
        ' is not read.
        If output.ToLower.Contains("error") Then
            Throw New Exception(output)
        End If

        ' Opens the export folder in the shell after a successful run (Windows only: Mono cannot
        ' open a folder).
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Process.Start(ticket.localFolder)
        Return New DriverResponse With {.Ok = True}
    End Function

    ''' <summary>
    ''' Connects, queries status and version, and returns them as text lines of the form "label
    ''' =[value]", each ending in CRLF; the labels ending in "?" hold the printer's flag values.
    ''' </summary>
    Public Overrides Function Estado(ByVal ticket As Ticket) As String
        Connect(ticket)
        Dim estadoImpresora As HasarImpresoraFiscalRG3561.RespuestaConsultarEstado = ofh.ConsultarEstado()

        Dim salida As String = "Operando en Modo Entrenamiento ? =[" & estadoImpresora.EstadoAuxiliar.getModoEntrenamiento & "]" & vbCrLf &
            "Estado Interno =[" & estadoImpresora.getEstadoInterno() & "]" & vbCrLf &
            "Código Comprobante =[" & estadoImpresora.getCodigoComprobante() & "]" & vbCrLf &
            "Comprobante en Curso =[" & estadoImpresora.getComprobanteEnCurso() & "]" & vbCrLf &
            "Número Último Comprobante =[" & estadoImpresora.getNumeroUltimoComprobante & "]" & vbCrLf &
            "Último Comprobante Cancelado ? =[" & estadoImpresora.EstadoAuxiliar.getUltimoComprobanteFueCancelado & "]" & vbCrLf &
            "Comprobantes Emitidos =[" & estadoImpresora.getCantidadEmitidos() & "]" & vbCrLf &
            "Comprobantes Cancelados =[" & estadoImpresora.getCantidadCancelados & "]" & vbCrLf &
            "Código Barras Memorizado ? =[" & estadoImpresora.EstadoAuxiliar.getCodigoBarrasAlmacenado & "]" & vbCrLf &
            "Datos de Cliente Memorizados ? =[" & estadoImpresora.EstadoAuxiliar.getDatosClienteAlmacenados & "]" & vbCrLf &
            "Memoria Auditoría Casi LLena ? =[" & estadoImpresora.EstadoAuxiliar.getMemoriaAuditoriaCasiLlena & "]" & vbCrLf &
            "Memoria Auditoría Llena ? =[" & estadoImpresora.EstadoAuxiliar.getMemoriaAuditoriaLlena & "]" & vbCrLf


        Dim respuestaConsultarVersion As HasarImpresoraFiscalRG3561.RespuestaConsultarVersion = ofh.ConsultarVersion()

        salida = salida &
                 "Version Protocolo ? =[" & respuestaConsultarVersion.getVersionProtocolo & "]" & vbCrLf &
                 "Fecha Firmware ? =[" & respuestaConsultarVersion.getFechaFirmware & "]" & vbCrLf &
                 "Version ? =[" & respuestaConsultarVersion.getVersion & "]" & vbCrLf

        Return salida

    End Function

End Class

' Drives a HASAR fiscal printer through FiscalPrinterLib. It can run from buttons on this form or,
' with a URL-escaped JSON ticket on the command line, headlessly. The buttons build a one-item
' Ticket from the text boxes and pass it to Emitir, EmitirNC or EmitirCambio. PrintTicket routes a
' deserialized ticket to a Z or X report or to one of those three by reporte and tipoFactura. The
' single ofh object, K_MODELO and the two error-code fields are shared by every path. Printer
' events store the error codes, and CompruebaEstadoDeImpresoraOCancela turns a nonzero code into
' an exception after each step. Each emit sets Modelo and Puerto, calls Comenzar, cancels pending
' documents, then opens, fills and closes a document and returns a DriverResponse as JSON.
Imports FiscalPrinterLib
Imports DriversPOSCommon
Imports CalmeFen.Interfaces
Imports CalmeFen.Libs
Imports CalmeFen.Libs.StringUtils

Public Class Form1
    ''' <summary>
    ''' The one printer object, created in Form1_Load and reused by every handler. Each operation
    ''' sets Puerto on it, and most also set Modelo, before calling Comenzar.
    ''' </summary>
    Dim ofh As FiscalPrinterLib.HASAR
    ''' <summary>
    ''' Model applied by Emitir, EmitirNC, EmitirCambio, CierreZ and CierreX. Only the buttons that
    ''' read cmbPort.SelectedValue change it, so the credit-note and Cambio buttons use whatever
    ''' value was last stored there.
    ''' </summary>
    Dim K_MODELO As ModelosDeImpresoras = ModelosDeImpresoras.MODELO_614
    ''' <summary>
    ''' Written by the ErrorFiscal event and read by CompruebaEstadoDeImpresoraOCancela. Only Emitir
    ''' and EmitirNC reset it to 0 when they start.
    ''' </summary>
    Private CodigoErrorFiscal As Integer
    ''' <summary>
    ''' Same life cycle as CodigoErrorFiscal, for printer-mechanism errors raised by ErrorImpresora.
    ''' </summary>
    Private CodigoErrorImpresora As Integer

    Public Sub New()
        InitializeComponent()
        ' Load is wired by hand here, so Form1_Load has no Handles clause.
        AddHandler Load, AddressOf Form1_Load
    End Sub

    ''' <summary>
    ''' Creates the printer object and fills the model list. With two arguments,
    ''' HASAR.exe &lt;driver&gt; &lt;URL-escaped JSON ticket&gt;, it prints the ticket, writes the result
    ''' to standard output and exits without showing the form; the model stays K_MODELO.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs)
        ofh = New FiscalPrinterLib.HASAR
        ' Subscribed before any printer call, so errors raised while connecting already reach the
        ' code fields.
        AddHandler ofh.ErrorFiscal, AddressOf ErrorFiscal
        AddHandler ofh.ErrorImpresora, AddressOf ErrorImpresora
        ' Despite its name, cmbPort lists the printer models. Its SelectedValue is copied into
        ' K_MODELO by the buttons that print.
        cmbPort.DataSource = [Enum].GetValues(GetType(ModelosDeImpresoras))

        ' Index 1 holds the ticket. A single argument leaves the form in interactive mode.
        If My.Application.CommandLineArgs.Count >= 2 Then
            ' UTF-8 without a byte order mark, so the caller reads accented text as written.
            Console.OutputEncoding = New System.Text.UTF8Encoding(False)
            Try
                ' The argument is URL-unescaped first and then JSON-deserialized into a Ticket.
                ' PrintTicket writes its own response to standard output.
                PrintTicket(JSonUtils.DeserializeObject(Of Ticket)(Uri.UnescapeDataString(My.Application.CommandLineArgs(1))))
            Catch ex As Exception
                ' Errors raised outside Emitir's own Try come back in the same JSON form.
                Console.WriteLine(JSonUtils.SerializeObject(New DriverResponse With {.ErrorMessage = ex.Message}, False))
            End Try
            ' Reached after the Catch as well, so the process ends whether the print succeeded or
            ' failed.
            System.Windows.Forms.Application.Exit()
        End If
    End Sub

    Private Sub butEmitir_Click(sender As Object, e As EventArgs) Handles butEmitir.Click
        Try

            ' Spaces are stripped and a trailing comma gets "00": "1 250," becomes "1250,00".
            ' Double.Parse then reads it with the current culture's decimal separator.
            Dim a As String = txtImporte.Text.Replace(" ", "")
            If a.EndsWith(",") Then a = a & "00"
            Dim importe As Double = Double.Parse(a)
            ' SelectedValue is an Object and is converted implicitly to the enum.
            K_MODELO = cmbPort.SelectedValue

            Dim ticket As New Ticket

            Dim item As TicketItem

            ticket.tipoFactura = EnumTipoFactura.TICKET_FACTURA_B
            If (String.IsNullOrEmpty(txtPuerto.Text)) Then
                ' Placeholder only. With an empty port box, the loop below overwrites it with 1 to
                ' 10.
                ticket.port = 0
            Else
                ' The text is converted implicitly to the port type. Non-numeric text throws and
                ' is shown by the outer Catch.
                ticket.port = txtPuerto.Text
            End If

            ticket.items = New List(Of TicketItem)
            ticket.customerDocumentNumber = 0
            ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.SIN_DEFINIR
            ' On a non-numeric DNI, TryParse writes 0. A zero number makes EnviarDatosCliente skip
            ' the customer block, which avoids mapping SIN_DEFINIR.
            Long.TryParse(txtDNI.Text, ticket.customerDocumentNumber)
            item = New TicketItem
            item.title = txtDescripcion.Text
            item.quantity = 1
            item.total = importe
            ' IVA rate in percent. Emitir divides it by 100.
            item.alicIVA = 21
            ticket.items.Add(item)

            If (Not String.IsNullOrEmpty(txtPuerto.Text)) Then
                Emitir(ticket)

            Else
                Dim res As String = String.Empty

                ' Each port runs a full Emitir. "Ok." is recorded whenever Emitir returns without
                ' throwing, and the JSON it returns is not inspected here. Only errors raised
                ' before Emitir's own Try (connecting, cancelling, customer data) reach this
                ' Catch.
                For i As Integer = 1 To 10
                    ticket.port = i
                    Try
                        Emitir(ticket)

                        res &= "Puerto " & i & ": " & "Ok." & Environment.NewLine

                    Catch ex As Exception
                        res &= "Puerto " & i & ": " & ex.Message & Environment.NewLine

                    End Try

                Next

                ' One line per port attempted, for example "Puerto 3: Ok.".
                MessageBox.Show(res)


            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a TICKET_FACTURA_A for a RESPONSABLE_INSCRIPTO customer. Nothing here catches
    ''' exceptions, so parse or printer errors leave this handler.
    ''' </summary>
    Private Sub butEmitirTFA_Click(sender As Object, e As EventArgs) Handles butEmitirTFA.Click
        Dim a As String = txtImporte.Text.Replace(" ", "")
        If a.EndsWith(",") Then a = a & "00"
        Dim importe As Double = Double.Parse(a)
        K_MODELO = cmbPort.SelectedValue

        Dim ticket As New Ticket

        Dim item As TicketItem

        ticket.tipoFactura = EnumTipoFactura.TICKET_FACTURA_A
        ticket.port = txtPuerto.Text
        ticket.items = New List(Of TicketItem)
        ' CLng throws on an empty or non-numeric DNI, so the TryParse below only runs on text that
        ' already parsed.
        ticket.customerDocumentNumber = CLng(txtDNI.Text)

        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.RESPONSABLE_INSCRIPTO

        Long.TryParse(txtDNI.Text, ticket.customerDocumentNumber)

        item = New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = importe
        item.alicIVA = 21
        ticket.items.Add(item)
        ' Shows the ticket as JSON so it can be edited and resent through Button1.
        txtJSON.Text = JSonUtils.SerializeObject(ticket, True)

        ' The JSON response is discarded; errors inside the print show only through the event
        ' message boxes.
        Emitir(ticket)
    End Sub

    ''' <summary>
    ''' The argument is compared numerically with EnumTipoFactura.TICKET_FACTURA_A, because callers
    ''' pass ticket.tipoFactura. Only that value reads the A counter; every other value reads the
    ''' B/C counter. The Object result is converted to Integer on return.
    ''' </summary>
    Private Function GetUltimoNro(ByVal tipoFact As DocumentosFiscales) As Integer
        Dim ult As New Object
        If (tipoFact = EnumTipoFactura.TICKET_FACTURA_A) Then
            ult = ofh.UltimoDocumentoFiscalA()
        Else
            ult = ofh.UltimoDocumentoFiscalBC()
        End If
        Return ult
    End Function

    ''' <summary>
    ''' Failures before the Try propagate to the caller: connection, cancelling and customer data.
    ''' Failures inside the Try are caught, the document is aborted and the error goes into the
    ''' returned JSON. The Object result is always that JSON string.
    ''' </summary>
    Private Function Emitir(ByVal ticket As Ticket) As Object
        Dim response As New DriverResponse
        ' Cleared so that a code left by an earlier operation doesn't fail this run's first check.
        CodigoErrorFiscal = 0
        CodigoErrorImpresora = 0
        response.Ok = False
        ' Unmapped invoice types come back as 0 instead of throwing.
        Dim tipoFactura As DocumentosFiscales = TipoFacturaToTipoDocumentoHasar(ticket.tipoFactura)
        ofh.Modelo = K_MODELO

        ofh.kIVA = False
        ofh.Puerto = ticket.port
        ofh.Comenzar()

        ' Error events raised during Comenzar surface here as an exception.
        CompruebaEstadoDeImpresoraOCancela("conectando a la impresora", ofh)


        ' Last number before anything is printed. The Catch compares against it to tell whether
        ' this attempt used up a number.
        Dim nro As Integer = GetUltimoNro(ticket.tipoFactura)

        ' Clears any document left open on the printer, so AbrirComprobanteFiscal starts from a
        ' clean state.
        ofh.TratarDeCancelarTodo()


        CompruebaEstadoDeImpresoraOCancela("cancelando documentos anteriores", ofh)

        EnviarDatosCliente(ticket)

        Try
            ofh.AbrirComprobanteFiscal(tipoFactura)
            ' A deposit prints a banner between two blank fiscal lines, right after opening.
            If (ticket.esSeña) Then

                ofh.ImprimirTextoFiscal(" ")
                ofh.ImprimirTextoFiscal("----------SEÑA----------")
                ofh.ImprimirTextoFiscal(" ")
            End If
            CompruebaEstadoDeImpresoraOCancela("abriendo comprobante", ofh)
            ' Read once the document is open. It becomes response.Number and is also passed to
            ' CerrarComprobanteFiscal.
            Dim ultTick As Integer = GetUltimoNro(ticket.tipoFactura)
            response.Number = ultTick

            Dim totalConIVA As Decimal


            For Each item As DriversPOSCommon.TicketItem In ticket.items

                ' Titles are cut to 20 characters. The unit price includes IVA plus internal tax:
                ' subtotal 100, quantity 2, alicIVA 21 gives 100/2*1.21 = 60.5. An impuestoInterno
                ' of 10 adds 100*10/100 = 10, for 70.5. "/" is floating division in VB, so 21/100
                ' is 0.21.
                ofh.ImprimirItem(StringUtils.Left(item.title, 20),
                                 item.quantity,
                                 item.subtotal / item.quantity * (1 + item.alicIVA / 100) + item.subtotal * item.impuestoInterno / 100,
                                item.alicIVA,
                                 item.impuestoInterno)

                CompruebaEstadoDeImpresoraOCancela("agregando item", ofh)
                ' Line total for the payment. With the numbers above, 100*1.21 + 100*10/100 = 121
                ' + 10 = 131 is added to totalConIVA.
                totalConIVA += (item.subtotal * (1 + item.alicIVA / 100)) + (item.subtotal * item.impuestoInterno / 100)
                ' Both internal-tax flags are reset after each item.
                ofh.ImpuestoInternoPorMonto = False
                ofh.ImpuestoInternoFijo = False

            Next

            ' Perceptions are optional; a Nothing list skips the block.
            If (Not (ticket.perceptions Is Nothing)) Then

                For Each p As DriversPOSCommon.TicketPerception In ticket.perceptions
                    Dim nombrePercepcion As String = p.title
                    Dim importePercepcion As Double = p.amount
                    ofh.EspecificarPercepcionGlobal(nombrePercepcion, importePercepcion)
                    CompruebaEstadoDeImpresoraOCancela("cargando percepciones", ofh)
                    ' A document the printer reports as cancelled is turned into an exception, so
                    ' the Catch aborts and reports it.
                    If ofh.UltimoDocumentoFueCancelado Then Throw New Exception("Documento Cancelado")
                    ' Each perception adds to the amount paid, so the payment covers items plus
                    ' perceptions.
                    totalConIVA += p.amount
                Next
            End If

            ' In VB each listed variable gets its own New Object. They only receive Subtotal's
            ' outputs, which are not read afterwards.
            Dim sub1, sub2, sub3, sub4, sub5, sub6 As New Object

            ' The whole accumulated total is paid in one "Pago" line, converted from Decimal to
            ' Double.
            CType(ofh, IFiscal).ImprimirPago("Pago", CDbl(totalConIVA))
            CompruebaEstadoDeImpresoraOCancela("imprimiendo pago", ofh)
            CType(ofh, IFiscal).Subtotal(False, sub1, sub2, sub3, sub4, sub5, sub6)
            CompruebaEstadoDeImpresoraOCancela("imprimiendo subtotal", ofh)

            ' First argument omitted; ultTick is passed as the second.
            CType(ofh, IFiscal).CerrarComprobanteFiscal(, ultTick)
            CompruebaEstadoDeImpresoraOCancela("cerrando comprobante", ofh)

            ' Set only after the close check passes. Any earlier throw leaves Ok False.
            response.Ok = True

        Catch ex As Exception
            Dim ultTick As Integer = GetUltimoNro(ticket.tipoFactura)
            ' If the counter moved past nro, the failed attempt used a number and it is reported.
            ' With nro 120, a counter of 121 gives Number 121; a counter still at 120 leaves
            ' Number untouched.
            If (ultTick > nro) Then
                response.Number = ultTick
            End If
            response.ErrorMessage = ex.Message
            ' Aborts the open document so the next operation doesn't find it pending.
            ofh.Abortar()
        End Try
        Return JSonUtils.SerializeObject(response, False)

    End Function

    Private Sub EnviarDatosCliente(ByVal ticket As Ticket)
        ' The document number converts to Boolean, so any nonzero number sends customer data and 0
        ' skips it.
        If (ticket.customerDocumentNumber) Then

            Dim dom As String = ticket.customerAddress
            If String.IsNullOrEmpty(ticket.customerAddress) Then
                ' An empty address is sent as one space, so DatosCliente always gets a non-empty
                ' address.
                dom = " "
            End If

            CType(ofh, IFiscal).DatosCliente(
                ticket.customerName,
                ticket.customerDocumentNumber,
                TipoDocumentoToTipoDocumentoHasar(ticket.customerDocumentType),
                TipoResponsabilidadIVAToTipoResponsabilidadIVAHasar(ticket.customerTipoResponsabilidadIVA),
                dom
                )
            ' Called before the Try in Emitir and EmitirNC, so an error here skips Abortar and
            ' reaches their caller.
            CompruebaEstadoDeImpresoraOCancela("enviando datos del cliente", ofh)

        End If
    End Sub

    ''' <summary>
    ''' Same flow as Emitir for a credit note, which this printer prints as a non-fiscal
    ''' homologated document (DNFH) referenced to ticket.comprobanteAsociado. Returns the
    ''' DriverResponse as JSON, with the number the printer gave the note.
    ''' </summary>
    Private Function EmitirNC(ByVal ticket As Ticket) As Object
        Dim response As New DriverResponse
        ' Reset for the same reason as in Emitir.
        CodigoErrorFiscal = 0
        CodigoErrorImpresora = 0
        response.Ok = False
        ' Types that are not credit notes throw here, before the printer is used.
        Dim tipoNC As DocumentosNoFiscales = TipoFacturaToTipoDNFHasar(ticket.tipoFactura)
        ofh.Modelo = K_MODELO

        ofh.kIVA = False
        ofh.Puerto = ticket.port
        ofh.Comenzar()

        CompruebaEstadoDeImpresoraOCancela("conectando a la impresora", ofh)

        ' Unlike Emitir, no last number is recorded first. On failure Number stays unset.
        ofh.TratarDeCancelarTodo()
        CompruebaEstadoDeImpresoraOCancela("cancelando documentos anteriores", ofh)

        EnviarDatosCliente(ticket)

        Try
            ' Set before AbrirDNFH so the opened note is linked to the original document.
            ofh.DocumentoDeReferencia = ticket.comprobanteAsociado
            ofh.AbrirDNFH(tipoNC)
            CompruebaEstadoDeImpresoraOCancela("abriendo nota de crédito", ofh)

            Dim totalConIVA As Decimal
            For Each item As DriversPOSCommon.TicketItem In ticket.items
                ' Same unit price as in Emitir: IVA and internal tax included.
                ofh.ImprimirItem(StringUtils.Left(item.title, 20),
                                 item.quantity,
                                 item.subtotal / item.quantity * (1 + item.alicIVA / 100) + item.subtotal * item.impuestoInterno / 100,
                                 item.alicIVA,
                                 item.impuestoInterno)
                CompruebaEstadoDeImpresoraOCancela("agregando item", ofh)
                ' Same line total as in Emitir. There are no perceptions or subtotal step, so the
                ' payment is items only.
                totalConIVA += (item.subtotal * (1 + item.alicIVA / 100)) + (item.subtotal * item.impuestoInterno / 100)
            Next

            CType(ofh, IFiscal).ImprimirPago("Pago", CDbl(totalConIVA))
            CompruebaEstadoDeImpresoraOCancela("imprimiendo pago", ofh)

            Dim nroNC As Integer
            ' The first argument is omitted. nroNC receives the number returned as
            ' response.Number.
            ofh.CerrarDNFH(, nroNC)
            CompruebaEstadoDeImpresoraOCancela("cerrando nota de crédito", ofh)
            response.Number = nroNC
            response.Ok = True

        Catch ex As Exception
            response.ErrorMessage = ex.Message
            ofh.Abortar()
        End Try
        Return JSonUtils.SerializeObject(response, False)

    End Function

    ''' <summary>
    ''' The fiscal code is checked before the printer code. A message reads "Error agregando item: "
    ''' plus the library's description. Neither code is cleared here, so later checks keep throwing
    ''' until Emitir or EmitirNC resets them. The ofh parameter is the same object as the field.
    ''' </summary>
    Private Sub CompruebaEstadoDeImpresoraOCancela(ByVal operacion As String, ByVal ofh As FiscalPrinterLib.HASAR)


        If (Not (CodigoErrorFiscal = 0)) Then
            Throw New Exception("Error " & operacion & ": " & ofh.DescripcionStatusFiscal(CodigoErrorFiscal))

        End If
        If (Not CodigoErrorImpresora = 0) Then
            Throw New Exception("Error " & operacion & ": " & ofh.DescripcionStatusImpresor(CodigoErrorImpresora))
        End If

    End Sub

    Private Function TipoResponsabilidadIVAToTipoResponsabilidadIVAHasar(ByVal customerTipoResponsabilidadIVA As CalmeFen.Interfaces.EnumCondicionIVA) As TiposDeResponsabilidades
        Dim res As FiscalPrinterLib.TiposDeResponsabilidades

        If (String.IsNullOrEmpty(customerTipoResponsabilidadIVA)) Then
            res = FiscalPrinterLib.TiposDeResponsabilidades.CONSUMIDOR_FINAL
        Else

            ' Five conditions are mapped; NO_CATEGORIZADO becomes RESPONSABLE_NO_INSCRIPTO.
            ' SIN_DEFINIR reaches Case Else and throws. A ticket with a nonzero document number
            ' therefore needs one of the listed conditions.
            Select Case customerTipoResponsabilidadIVA
                Case EnumCondicionIVA.EXENTO
                    res = FiscalPrinterLib.TiposDeResponsabilidades.RESPONSABLE_EXENTO
                Case EnumCondicionIVA.CONSUMIDOR_FINAL
                    res = FiscalPrinterLib.TiposDeResponsabilidades.CONSUMIDOR_FINAL
                Case EnumCondicionIVA.RESPONSABLE_INSCRIPTO
                    res = FiscalPrinterLib.TiposDeResponsabilidades.RESPONSABLE_INSCRIPTO
                Case EnumCondicionIVA.MONOTRIBUTO
                    res = FiscalPrinterLib.TiposDeResponsabilidades.MONOTRIBUTO
                Case EnumCondicionIVA.NO_CATEGORIZADO
                    res = FiscalPrinterLib.TiposDeResponsabilidades.RESPONSABLE_NO_INSCRIPTO
                Case Else
                    Throw New Exception("Condición de impuesto desconocido " & customerTipoResponsabilidadIVA)
            End Select
        End If

        Return res

    End Function
    Private Function TipoDocumentoToTipoDocumentoHasar(customerDocumentType As CalmeFen.Interfaces.EnumTipoDocumento?) As FiscalPrinterLib.TiposDeDocumento

        ' A missing type is sent as TIPO_NINGUNO instead of failing.
        If (customerDocumentType Is Nothing) Then
            Return FiscalPrinterLib.TiposDeDocumento.TIPO_NINGUNO

        Else
            Select Case customerDocumentType
                Case EnumTipoDocumento.DNI
                    Return FiscalPrinterLib.TiposDeDocumento.TIPO_DNI
                Case EnumTipoDocumento.CUIT
                    Return FiscalPrinterLib.TiposDeDocumento.TIPO_CUIT
                Case EnumTipoDocumento.PASAPORTE
                    Return FiscalPrinterLib.TiposDeDocumento.TIPO_PASAPORTE
                Case EnumTipoDocumento.CUIL
                    Return FiscalPrinterLib.TiposDeDocumento.TIPO_CUIL
                Case Else
                    ' Any other type throws with its numeric value in the message.
                    Throw New Exception("Tipo de Documento desconocido " & customerDocumentType.Value)
            End Select
        End If

    End Function

    Private Function TipoFacturaToTipoDocumentoHasar(ByVal tipoFactura As CalmeFen.Interfaces.EnumTipoFactura) As DocumentosFiscales
        Dim res As FiscalPrinterLib.DocumentosFiscales

        ' Only the four invoice and ticket-invoice types are mapped.
        Select Case tipoFactura
            Case EnumTipoFactura.FACTURA_A
                res = FiscalPrinterLib.DocumentosFiscales.FACTURA_A

            Case EnumTipoFactura.FACTURA_B
                res = FiscalPrinterLib.DocumentosFiscales.FACTURA_B

            Case EnumTipoFactura.TICKET_FACTURA_A
                res = FiscalPrinterLib.DocumentosFiscales.TICKET_FACTURA_A

            Case EnumTipoFactura.TICKET_FACTURA_B
                res = FiscalPrinterLib.DocumentosFiscales.TICKET_FACTURA_B

            Case Else
                ' Unmapped types give 0. Emitir then opens the fiscal document with that value
                ' rather than throwing here.
                res = 0
        End Select
        Return res

    End Function

    ''' <summary>
    ''' Builds a TICKET_NOTA_CREDITO_B and sends it to EmitirNC. K_MODELO is not read from the combo
    ''' here, and comprobanteAsociado is left unset. CLng throws on an empty DNI; the JSON result is
    ''' discarded.
    ''' </summary>
    Private Sub butEmitirNC_Click(sender As Object, e As EventArgs) Handles butEmitirNC.Click
        Dim a As String = txtImporte.Text.Replace(" ", "")
        If a.EndsWith(",") Then a = a & "00"
        Dim importe As Double = Double.Parse(a)
        Dim ticket As New Ticket
        Dim item As DriversPOSCommon.TicketItem

        ticket.tipoFactura = EnumTipoFactura.TICKET_NOTA_CREDITO_B
        ticket.port = txtPuerto.Text
        ticket.customerName = "Consumidor final"
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.items = New List(Of TicketItem)
        item = New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = importe
        item.alicIVA = 21
        ticket.items.Add(item)

        EmitirNC(ticket)
    End Sub

    ''' <summary>
    ''' Same as butEmitirNC_Click but for TICKET_NOTA_CREDITO_A.
    ''' </summary>
    Private Sub butEmitirNCA_Click(sender As Object, e As EventArgs) Handles butEmitirNCA.Click
        Dim a As String = txtImporte.Text.Replace(" ", "")
        If a.EndsWith(",") Then a = a & "00"
        Dim importe As Double = Double.Parse(a)
        Dim ticket As New Ticket
        Dim item As TicketItem

        ticket.tipoFactura = EnumTipoFactura.TICKET_NOTA_CREDITO_A
        ticket.port = txtPuerto.Text
        ticket.customerName = "Consumidor final"
        ticket.customerDocumentNumber = CLng(txtDNI.Text)
        ticket.items = New List(Of TicketItem)
        item = New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = importe
        item.alicIVA = 21
        ticket.items.Add(item)

        EmitirNC(ticket)
    End Sub

    Private Function TipoFacturaToTipoDNFHasar(ByVal tipoFactura As CalmeFen.Interfaces.EnumTipoFactura) As DocumentosNoFiscales
        Dim res As FiscalPrinterLib.DocumentosNoFiscales

        ' Both plain and ticket credit notes, for A and B, are mapped; anything else throws.
        Select Case tipoFactura
            Case EnumTipoFactura.NOTA_CREDITO_A
                res = FiscalPrinterLib.DocumentosNoFiscales.NOTA_CREDITO_A

            Case EnumTipoFactura.NOTA_CREDITO_B
                res = FiscalPrinterLib.DocumentosNoFiscales.NOTA_CREDITO_B

            Case EnumTipoFactura.TICKET_NOTA_CREDITO_A
                res = FiscalPrinterLib.DocumentosNoFiscales.TICKET_NOTA_CREDITO_A

            Case EnumTipoFactura.TICKET_NOTA_CREDITO_B
                res = FiscalPrinterLib.DocumentosNoFiscales.TICKET_NOTA_CREDITO_B

            Case Else
                Throw New Exception("Tipo de nota de crédito no encontrado " & tipoFactura)

        End Select
        Return res

    End Function


    ''' <summary>
    ''' Floors and converts to text: 12.99 gives "12" and -1.5 gives "-2".
    ''' </summary>
    Private Function FC(ByVal importe As Double) As String
        Dim a As String = Math.Floor(importe)
        Return a
    End Function

    Private Sub butCierreZ_Click(sender As Object, e As EventArgs) Handles butCierreZ.Click
        ' The text box is converted to Integer for the call, so a non-numeric port throws here.
        CierreZ(txtPuerto.Text)

    End Sub

    ''' <summary>
    ''' Prints the Z report after cancelling pending documents. No status check is made and every
    ''' output value is discarded. Error codes raised here remain set for the next check.
    ''' </summary>
    Private Sub CierreZ(ByVal puerto As Integer)
        ofh.Modelo = K_MODELO
        ofh.Puerto = puerto
        ofh.Comenzar()

        ofh.TratarDeCancelarTodo()
        Dim z, dato1, dato2, dato3 As New Object
        Dim total, subtotal, subtotalNotas, subtotalPercibidoRG3337_1, subtotalPercibidoPorDia, notasPercibidoPorDia, facturasCanceladas, guiasPercibidoPorDia, percibidoRG3537_1PorDia, imporeDevolutionPorDia, devolutionPercibidoRG3537_1PorDia, todosPercibidoPorDia, impuestosInternosPercibidoPorDia, dato4, retencionesPercibidoPorDia, dato5, dato6, dato7, dato8, dato9, dato10 As New Object
        CType(ofh, FiscalPrinterLib.IFiscal).ReporteZ(z, dato1, dato2, dato3, total, subtotal, subtotalNotas, subtotalPercibidoRG3337_1,
                                                      subtotalPercibidoPorDia, notasPercibidoPorDia, facturasCanceladas,
                                                      guiasPercibidoPorDia, percibidoRG3537_1PorDia, imporeDevolutionPorDia,
                                                      devolutionPercibidoRG3537_1PorDia, todosPercibidoPorDia, impuestosInternosPercibidoPorDia,
                                                      dato4, retencionesPercibidoPorDia, dato5, dato6, dato7, dato8, dato9, dato10)

    End Sub

    ''' <summary>
    ''' Same sequence as CierreZ but prints an X report. Only PrintTicket calls it, for reporte "X".
    ''' </summary>
    Private Sub CierreX(ByVal puerto As Integer)
        ofh.Modelo = K_MODELO
        ofh.Puerto = puerto
        ofh.Comenzar()

        ofh.TratarDeCancelarTodo()
        Dim z, dato1, dato2, dato3 As New Object
        Dim total, subtotal, subtotalNotas, subtotalPercibidoRG3337_1, subtotalPercibidoPorDia, notasPercibidoPorDia, facturasCanceladas, guiasPercibidoPorDia, percibidoRG3537_1PorDia, imporeDevolutionPorDia, devolutionPercibidoRG3537_1PorDia, todosPercibidoPorDia, impuestosInternosPercibidoPorDia, dato4, retencionesPercibidoPorDia, dato5, dato6, dato7, dato8, dato9, dato10 As New Object
        CType(ofh, FiscalPrinterLib.IFiscal).ReporteX(z, dato1, dato2, dato3, total, subtotal, subtotalNotas, subtotalPercibidoRG3337_1,
                                                      subtotalPercibidoPorDia, notasPercibidoPorDia, facturasCanceladas,
                                                      guiasPercibidoPorDia, percibidoRG3537_1PorDia, imporeDevolutionPorDia,
                                                      devolutionPercibidoRG3537_1PorDia, todosPercibidoPorDia, impuestosInternosPercibidoPorDia,
                                                      dato4, retencionesPercibidoPorDia, dato5, dato6, dato7, dato8, dato9, dato10)

    End Sub

    Private Sub PrintTicket(ByVal ticket As Ticket)
        ' A "Z" or "X" report takes precedence over tipoFactura; nothing else in the ticket is
        ' used then, and the result is a DriverResponse with Ok.
        If (ticket.reporte = "Z") Then
            CierreZ(ticket.port)
            Console.WriteLine(JSonUtils.SerializeObject(New DriverResponse With {.Ok = True}, False))
            Exit Sub

        ElseIf ticket.reporte = "X" Then
            CierreX(ticket.port)
            Console.WriteLine(JSonUtils.SerializeObject(New DriverResponse With {.Ok = True}, False))
            Exit Sub
        End If

        ' All four credit-note types go to the DNFH path.
        If (ticket.tipoFactura = EnumTipoFactura.TICKET_NOTA_CREDITO_B _
            OrElse
           ticket.tipoFactura = EnumTipoFactura.TICKET_NOTA_CREDITO_A _
            OrElse
           ticket.tipoFactura = EnumTipoFactura.NOTA_CREDITO_B _
            OrElse
           ticket.tipoFactura = EnumTipoFactura.NOTA_CREDITO_A) Then
            Console.WriteLine(EmitirNC(ticket))

        Else

            ' A ticket with no invoice type prints as a non-fiscal document through EmitirCambio.
            If (ticket.tipoFactura = EnumTipoFactura.SIN_DEFINIR) Then
                Console.WriteLine(EmitirCambio(ticket))

            Else

                ' Any other type goes to Emitir; types it can't map are sent to the printer as 0.
                Console.WriteLine(Emitir(ticket))
            End If
        End If

    End Sub

    Private Sub ErrorFiscal(ByVal flag As Integer)
        ' In the form the message box appears before the code is stored (none on the command
        ' line, where no one could dismiss it); the exception follows at the next status check.
        If My.Application.CommandLineArgs.Count < 2 Then MessageBox.Show("Error fiscal: " & flag)
        CodigoErrorFiscal = flag
    End Sub

    Private Sub ErrorImpresora(ByVal flag As Integer)
        ' Same pattern as ErrorFiscal, for the code CompruebaEstadoDeImpresoraOCancela checks
        ' second.
        If My.Application.CommandLineArgs.Count < 2 Then MessageBox.Show("Error impresora: " & flag)
        CodigoErrorImpresora = flag
    End Sub

    ''' <summary>
    ''' Builds a non-fiscal ticket with no tipoFactura. Unlike the other buttons, the amount is read
    ''' by Decimal.Parse without stripping spaces or completing a trailing comma.
    ''' </summary>
    Private Sub butEmitirCambio_Click(sender As Object, e As EventArgs) Handles butEmitirCambio.Click
        Dim ticket As New Ticket
        ticket.items = New List(Of TicketItem)
        Dim item As New TicketItem
        item.title = txtDescripcion.Text
        item.total = Decimal.Parse(txtImporte.Text)
        ticket.items.Add(item)
        ticket.port = txtPuerto.Text
        EmitirCambio(ticket)
    End Sub

    ''' <summary>
    ''' Prints each item's title and subtotal, formatted as currency in the current culture. No
    ''' status check is made, and the result is a DriverResponse JSON with Ok.
    ''' </summary>
    Private Function EmitirCambio(ticket As Ticket) As Object
        ofh.Modelo = K_MODELO
        ofh.Puerto = ticket.port
        ofh.Comenzar()

        ofh.TratarDeCancelarTodo()
        ' Unlike the fiscal paths, no status check follows these calls. Error events only set the
        ' code fields.
        CType(ofh, IFiscal).AbrirComprobanteNoFiscal()

        For Each i As TicketItem In ticket.items
            ofh.ImprimirTextoNoFiscal(i.title & " " & FormatCurrency(i.subtotal))

        Next
        CType(ofh, IFiscal).CerrarComprobanteNoFiscal()

        Return JSonUtils.SerializeObject(New DriverResponse With {.Ok = True}, False)
    End Function

    ''' <summary>
    ''' Sends the JSON in txtJSON through the same routing as the command line, with the model from
    ''' the combo. The response goes to standard output.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim t As Ticket = JSonUtils.DeserializeObject(Of Ticket)(txtJSON.Text)
        K_MODELO = cmbPort.SelectedValue
        PrintTicket(t)

    End Sub

    ''' <summary>
    ''' FACTURA_B variant of butEmitir_Click for one given port. There is no Try and no port sweep.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim a As String = txtImporte.Text.Replace(" ", "")
        If a.EndsWith(",") Then a = a & "00"
        Dim importe As Double = Double.Parse(a)
        K_MODELO = cmbPort.SelectedValue

        Dim ticket As New Ticket

        Dim item As TicketItem

        ticket.tipoFactura = EnumTipoFactura.FACTURA_B
        ticket.port = txtPuerto.Text
        ticket.items = New List(Of TicketItem)
        ticket.customerDocumentNumber = 0
        ticket.customerTipoResponsabilidadIVA = EnumCondicionIVA.SIN_DEFINIR
        Long.TryParse(txtDNI.Text, ticket.customerDocumentNumber)
        item = New TicketItem
        item.title = txtDescripcion.Text
        item.quantity = 1
        item.total = importe
        item.alicIVA = 21
        ticket.items.Add(item)

        Emitir(ticket)

    End Sub

    Private Sub busStatus_Click(sender As Object, e As EventArgs) Handles butStatus.Click
        ' Only Puerto is set, so the model is whatever a previous operation left on ofh.
        ofh.Puerto = txtPuerto.Text
        ofh.Comenzar()
        MessageBox.Show("Descripcion de estado de controlador: " & ofh.DescripcionEstadoControlador & " | Codigo de estado controlador " & ofh.EstadoControlador.ToString())

    End Sub

    ''' <summary>
    ''' Connects to the port in the box and cancels whatever document is pending there, without a
    ''' status check.
    ''' </summary>
    Private Sub Cancelar_Click(sender As Object, e As EventArgs) Handles Cancelar.Click

        ofh.Puerto = txtPuerto.Text
        ofh.Comenzar()
        ofh.TratarDeCancelarTodo()

    End Sub


    ''' <summary>
    ''' Creates a HASAR instance and drops it. Constructing the object is its only effect.
    ''' </summary>
    Sub CheckOCX()
        Dim x As FiscalPrinterLib.HASAR
        x = New FiscalPrinterLib.HASAR

    End Sub

End Class

' Stand-in for the HASAR second generation fiscal printer library (hfl.argentina, RG 3561) that
' 005_HAS2GDLL drives; only the members it calls. There is no printer: the printer at an IP is a
' folder under the temp folder, where contadores.txt keeps the last number of each document type
' and diario.txt the journal of what was printed. Nothing is written to standard output.
Imports System.IO

Public Class HasarException
    Inherits Exception
    Public Sub New(mensaje As String)
        MyBase.New(mensaje)
    End Sub
End Class

Namespace Hasar_Funcs
    Public Class AtributosDeTexto
        Public Centrado As Boolean
        Public Sub setCentrado(valor As Boolean)
            Centrado = valor
        End Sub
    End Class
End Namespace

Namespace Estados_Fiscales_RG3561
    ''' <summary>Printer condition carried by eventoImpresora.</summary>
    Public Class EstadoImpresora
        Public FaltaPapel, Ocupada, OffLine, TapaAbierta As Boolean
        Public Function getFaltaPapelReceipt() As Boolean
            Return FaltaPapel
        End Function
        Public Function getImpresoraOcupada() As Boolean
            Return Ocupada
        End Function
        Public Function getImpresoraOffLine() As Boolean
            Return OffLine
        End Function
        Public Function getTapaAbierta() As Boolean
            Return TapaAbierta
        End Function
    End Class
End Namespace

Public Class HasarImpresoraFiscalRG3561
    Public Enum TipoReporte
        REPORTE_Z = 1
        REPORTE_X = 2
    End Enum
    Public Enum TiposComprobante
        NO_DOCUMENTO = 0
        FACTURA_A = 1
        NOTA_DE_CREDITO_A = 3
        FACTURA_B = 6
        NOTA_DE_CREDITO_B = 8
        TIQUE_FACTURA_A = 81
        TIQUE_FACTURA_B = 82
        TIQUE_NOTA_CREDITO_A = 112
        TIQUE_NOTA_CREDITO_B = 113
        GENERICO = 910
    End Enum
    Public Enum ModosDeDisplay
        DISPLAY_NO
        DISPLAY_SI
    End Enum
    Public Enum CondicionesIVA
        GRAVADO
    End Enum
    Public Enum ModosDeMonto
        MODO_SUMA_MONTO
    End Enum
    Public Enum ModosDeImpuestosInternos
        II_VARIABLE_PORCENTUAL
    End Enum
    Public Enum ModosDePrecio
        MODO_PRECIO_TOTAL
    End Enum
    Public Enum UnidadesMedida
        UNIDAD
    End Enum
    Public Enum TiposTributos
        PERCEPCION_IIBB
        IMPUESTOS_INTERNOS
    End Enum
    Public Enum ModosDePago
        PAGAR
    End Enum
    Public Enum TiposDeResponsabilidadesCliente
        RESPONSABLE_INSCRIPTO
        RESPONSABLE_EXENTO
        NO_RESPONSABLE
        CONSUMIDOR_FINAL
        RESPONSABLE_MONOTRIBUTO
    End Enum
    Public Enum TiposDeDocumentoCliente
        TIPO_NINGUNO
        TIPO_DNI
        TIPO_CUIT
        TIPO_CUIL
        TIPO_PASAPORTE
    End Enum
    Public Enum TiposReporteAFIP
        REPORTE_ELECTRONICO
    End Enum
    Public Enum IdentificadorBloque
        BLOQUE_INFORMACION
        BLOQUE_FINAL
    End Enum

    Public Class RespuestaCerrarDocumento
        Public Numero As Integer
        Public Function getNumeroComprobante() As Integer
            Return Numero
        End Function
    End Class

    Public Class RespuestaObtenerPrimerBloqueReporteElectronico
        Public Registro As IdentificadorBloque
        Public Informacion As String
        Public Function getRegistro() As IdentificadorBloque
            Return Registro
        End Function
        Public Function getInformacion() As String
            Return Informacion
        End Function
    End Class

    Public Class RespuestaObtenerSiguienteBloqueReporteElectronico
        Inherits RespuestaObtenerPrimerBloqueReporteElectronico
    End Class

    Public Class EstadoAuxiliarImpresora
        Public ModoEntrenamiento, UltimoCancelado, CodigoBarras, DatosCliente, MemoriaCasiLlena, MemoriaLlena As Boolean
        Public Function getModoEntrenamiento() As Boolean
            Return ModoEntrenamiento
        End Function
        Public Function getUltimoComprobanteFueCancelado() As Boolean
            Return UltimoCancelado
        End Function
        Public Function getCodigoBarrasAlmacenado() As Boolean
            Return CodigoBarras
        End Function
        Public Function getDatosClienteAlmacenados() As Boolean
            Return DatosCliente
        End Function
        Public Function getMemoriaAuditoriaCasiLlena() As Boolean
            Return MemoriaCasiLlena
        End Function
        Public Function getMemoriaAuditoriaLlena() As Boolean
            Return MemoriaLlena
        End Function
    End Class

    Public Class RespuestaConsultarEstado
        Public EstadoAuxiliar As New EstadoAuxiliarImpresora
        Public EstadoInterno As String
        Public CodigoComprobante As TiposComprobante
        Public ComprobanteEnCurso As Boolean
        Public NumeroUltimo, Emitidos, Cancelados As Integer
        Public Function getEstadoInterno() As String
            Return EstadoInterno
        End Function
        Public Function getCodigoComprobante() As TiposComprobante
            Return CodigoComprobante
        End Function
        Public Function getComprobanteEnCurso() As Boolean
            Return ComprobanteEnCurso
        End Function
        Public Function getNumeroUltimoComprobante() As Integer
            Return NumeroUltimo
        End Function
        Public Function getCantidadEmitidos() As Integer
            Return Emitidos
        End Function
        Public Function getCantidadCancelados() As Integer
            Return Cancelados
        End Function
    End Class

    Public Class RespuestaConsultarVersion
        Public Function getVersionProtocolo() As String
            ' Always the fixed text "RG3561", whatever the printer at the folder.
            Return "RG3561"
        End Function
        Public Function getFechaFirmware() As String
            ' This is the last write time of this stub's own assembly file, not a date reported by
            ' a printer.
            Return File.GetLastWriteTime(GetType(HasarImpresoraFiscalRG3561).Assembly.Location).ToString("yyyy-MM-dd")
        End Function
        Public Function getVersion() As String
            ' The version of this stub's assembly, not a firmware version read from a printer.
            Return GetType(HasarImpresoraFiscalRG3561).Assembly.GetName().Version.ToString()
        End Function
    End Class

    ''' <summary>
    ''' eventoImpresora is declared but never raised in this stub, so handlers never see paper-out,
    ''' busy, offline or open-cover states.
    ''' </summary>
    Public Event eventoImpresora(estado As Estados_Fiscales_RG3561.EstadoImpresora)

    Private carpeta As String
    Private registro As String
    Private abierto As TiposComprobante = TiposComprobante.NO_DOCUMENTO
    Private lineas As New List(Of String)
    Private datosCliente As String
    Private ultimoCancelado As Boolean
    Private bloques As Queue(Of String)

    ''' <summary>
    ''' puerto only goes into the log line; the folder is chosen by ip alone, so two ports on one IP
    ''' share counters and journal.
    ''' </summary>
    Public Sub conectar(ip As String, Optional puerto As Integer = 0)
        If String.IsNullOrEmpty(ip) Then Throw New HasarException("Error de apertura: no se indicó la dirección de la impresora")
        carpeta = Path.Combine(Path.GetTempPath(), "hfl.argentina", ip.Replace(":", "_"))
        Directory.CreateDirectory(carpeta)
        Registrar("conectar " & ip & " " & puerto)
    End Sub

    Public Sub archivoRegistro(archivo As String)
        registro = archivo
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(archivo)))
    End Sub

    Public Sub AbrirDocumento(tipo As TiposComprobante)
        Conectada()
        If abierto <> TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_DOCUMENT_IN_PROGRESS")
        If tipo = TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_INVALID_DOCUMENT_TYPE")
        abierto = tipo
        lineas.Clear()
        If datosCliente IsNot Nothing Then lineas.Add(datosCliente)
        Registrar("AbrirDocumento " & tipo.ToString())
    End Sub

    Public Sub CargarDatosCliente(nombre As String, numero As Long, responsabilidad As TiposDeResponsabilidadesCliente, tipoDocumento As TiposDeDocumentoCliente, domicilio As String, linea1 As String, linea2 As String, linea3 As String)
        Conectada()
        If abierto <> TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_DOCUMENT_IN_PROGRESS")
        datosCliente = "Cliente: " & nombre & " " & tipoDocumento.ToString() & " " & numero & " " & responsabilidad.ToString() & " " & domicilio
    End Sub

    Public Sub ImprimirTextoFiscal(atributos As Hasar_Funcs.AtributosDeTexto, texto As String, Optional display As ModosDeDisplay = ModosDeDisplay.DISPLAY_NO)
        ' atributos (such as centering) and display are ignored; the text is stored plain.
        Imprimir(texto)
    End Sub

    Public Sub ImprimirTextoGenerico(atributos As Hasar_Funcs.AtributosDeTexto, texto As String)
        Imprimir(texto)
    End Sub

    Public Sub ImprimirItem(descripcion As String, cantidad As Double, precio As Double, condicion As CondicionesIVA, alicuotaIVA As Double, modoMonto As ModosDeMonto, modoImpuestos As ModosDeImpuestosInternos, impuestosInternos As Double, display As ModosDeDisplay, modoPrecio As ModosDePrecio, unidadesReferencia As Integer, codigoBarras As String, codigoInterno As String, unidad As UnidadesMedida)
        ' Only the description, quantity, price and IVA rate are kept; the IVA condition, amount
        ' and price modes, internal taxes, barcode, internal code and unit are ignored, and no tax
        ' or total is computed.
        Imprimir(descripcion & " " & cantidad & " x " & precio.ToString("0.00") & " (" & alicuotaIVA & "%)")
    End Sub

    Public Sub ImprimirDescuentoItem(descripcion As String, monto As Double, display As ModosDeDisplay, modoPrecio As ModosDePrecio)
        ' The display and price mode are ignored; the discount is journaled as a negative text
        ' line, not applied to any total.
        Imprimir(descripcion & " -" & monto.ToString("0.00"))
    End Sub

    Public Sub ImprimirOtrosTributos(tipo As TiposTributos, descripcion As String, baseImponible As Double, importe As Double)
        ' tipo and baseImponible are ignored; only the description and amount are recorded.
        Imprimir(descripcion & " " & importe.ToString("0.00"))
    End Sub

    Public Sub ImprimirPago(descripcion As String, monto As Double, modo As ModosDePago)
        ' modo is ignored; the payment is stored as text and no change or balance is computed.
        Imprimir(descripcion & " " & monto.ToString("0.00"))
    End Sub

    ''' <summary>Closes the open document and gives it the next number of its type.</summary>
    Public Function CerrarDocumento() As RespuestaCerrarDocumento
        Conectada()
        If abierto = TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_NO_DOCUMENT_IN_PROGRESS")
        Dim contadores As Dictionary(Of String, Integer) = LeerContadores()
        Dim numero As Integer = Contador(contadores, abierto.ToString()) + 1
        contadores(abierto.ToString()) = numero
        contadores("EMITIDOS") = Contador(contadores, "EMITIDOS") + 1
        contadores("ULTIMO") = numero
        GuardarContadores(contadores)
        Diario(abierto.ToString() & " " & numero & vbLf & String.Join(vbLf, lineas))
        Registrar("CerrarDocumento " & abierto.ToString() & " " & numero)
        abierto = TiposComprobante.NO_DOCUMENTO
        datosCliente = Nothing
        ultimoCancelado = False
        Return New RespuestaCerrarDocumento With {.Numero = numero}
    End Function

    Public Sub Cancelar()
        Conectada()
        If abierto <> TiposComprobante.NO_DOCUMENTO Then
            Dim contadores As Dictionary(Of String, Integer) = LeerContadores()
            contadores("CANCELADOS") = Contador(contadores, "CANCELADOS") + 1
            GuardarContadores(contadores)
            Diario(abierto.ToString() & " CANCELADO")
            ultimoCancelado = True
        End If
        abierto = TiposComprobante.NO_DOCUMENTO
        datosCliente = Nothing
    End Sub

    Public Sub CerrarJornadaFiscal(tipo As TipoReporte)
        Conectada()
        If abierto <> TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_DOCUMENT_IN_PROGRESS")
        Dim contadores As Dictionary(Of String, Integer) = LeerContadores()
        Dim numero As Integer = Contador(contadores, tipo.ToString()) + 1
        contadores(tipo.ToString()) = numero
        GuardarContadores(contadores)
        ' The X and Z reports each get their own counter here and only list issued and cancelled
        ' counts, with no tax totals.
        Diario(tipo.ToString() & " " & numero & vbLf & "Emitidos: " & Contador(contadores, "EMITIDOS") & " Cancelados: " & Contador(contadores, "CANCELADOS"))
    End Sub

    Public Function ConsultarEstado() As RespuestaConsultarEstado
        Conectada()
        Dim contadores As Dictionary(Of String, Integer) = LeerContadores()
        Dim r As New RespuestaConsultarEstado With {
            .EstadoInterno = If(abierto = TiposComprobante.NO_DOCUMENTO, "En jornada fiscal", "Comprobante abierto"),
            .CodigoComprobante = abierto,
            .ComprobanteEnCurso = abierto <> TiposComprobante.NO_DOCUMENTO,
            .NumeroUltimo = Contador(contadores, "ULTIMO"),
            .Emitidos = Contador(contadores, "EMITIDOS"),
            .Cancelados = Contador(contadores, "CANCELADOS")}
        ' Only UltimoCancelado and DatosCliente reflect state; ModoEntrenamiento, CodigoBarras,
        ' MemoriaCasiLlena and MemoriaLlena always stay False here.
        r.EstadoAuxiliar.UltimoCancelado = ultimoCancelado
        r.EstadoAuxiliar.DatosCliente = datosCliente IsNot Nothing
        Return r
    End Function

    Public Function ConsultarVersion() As RespuestaConsultarVersion
        Conectada()
        Return New RespuestaConsultarVersion
    End Function

    ''' <summary>The journal entries dated from desde to hasta, one block each.</summary>
    Public Function ObtenerPrimerBloqueReporteElectronico(desde As Date, hasta As Date, tipo As TiposReporteAFIP) As RespuestaObtenerPrimerBloqueReporteElectronico
        Conectada()
        bloques = New Queue(Of String)
        Dim archivo As String = Path.Combine(carpeta, "diario.txt")
        If File.Exists(archivo) Then
            For Each entrada As String In File.ReadAllText(archivo).Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                ' The date comes from the first ten characters of each journal entry, which Diario
                ' writes as yyyy-MM-dd; the tipo argument is ignored.
                Dim fecha As Date = Date.ParseExact(entrada.Substring(0, 10), "yyyy-MM-dd", Nothing)
                If fecha >= desde.Date AndAlso fecha <= hasta.Date Then bloques.Enqueue(entrada)
            Next
        End If
        Return SiguienteBloque(New RespuestaObtenerPrimerBloqueReporteElectronico)
    End Function

    Public Function ObtenerSiguienteBloqueReporteElectronico() As RespuestaObtenerSiguienteBloqueReporteElectronico
        Return SiguienteBloque(New RespuestaObtenerSiguienteBloqueReporteElectronico)
    End Function

    Private Function SiguienteBloque(Of T As RespuestaObtenerPrimerBloqueReporteElectronico)(r As T) As T
        If bloques IsNot Nothing AndAlso bloques.Count > 0 Then
            r.Registro = IdentificadorBloque.BLOQUE_INFORMACION
            r.Informacion = bloques.Dequeue()
        Else
            r.Registro = IdentificadorBloque.BLOQUE_FINAL
        End If
        Return r
    End Function

    Private Sub Imprimir(texto As String)
        Conectada()
        If abierto = TiposComprobante.NO_DOCUMENTO Then Throw New HasarException("POS_NO_DOCUMENT_IN_PROGRESS")
        lineas.Add(texto)
    End Sub

    Private Sub Conectada()
        If carpeta Is Nothing Then Throw New HasarException("Error de apertura: la impresora no está conectada")
    End Sub

    Private Function LeerContadores() As Dictionary(Of String, Integer)
        Dim contadores As New Dictionary(Of String, Integer)
        Dim archivo As String = Path.Combine(carpeta, "contadores.txt")
        If File.Exists(archivo) Then
            For Each linea As String In File.ReadAllLines(archivo)
                Dim partes() As String = linea.Split("="c)
                contadores(partes(0)) = CInt(partes(1))
            Next
        End If
        Return contadores
    End Function

    Private Function Contador(contadores As Dictionary(Of String, Integer), clave As String) As Integer
        Return If(contadores.ContainsKey(clave), contadores(clave), 0)
    End Function

    Private Sub GuardarContadores(contadores As Dictionary(Of String, Integer))
        File.WriteAllLines(Path.Combine(carpeta, "contadores.txt"), contadores.Select(Function(c) c.Key & "=" & c.Value))
    End Sub

    Private Sub Diario(texto As String)
        File.AppendAllText(Path.Combine(carpeta, "diario.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & texto & vbLf & vbLf)
    End Sub

    Private Sub Registrar(texto As String)
        If registro IsNot Nothing Then File.AppendAllText(registro, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & texto & vbLf)
    End Sub
End Class

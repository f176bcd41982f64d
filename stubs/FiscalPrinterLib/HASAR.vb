' Stand-in for the HASAR first generation fiscal printer ActiveX (FiscalPrinterLib.HASAR and its
' IFiscal interface) that 003_HASAR drives; only the members it calls, as a plain class that
' New FiscalPrinterLib.HASAR creates. There is no printer: the printer on a port is a folder under
' the temp folder, where contadores.txt keeps the last number of each document kind and diario.txt
' the journal of what was printed. As the control does, a command that the printer refuses raises
' ErrorFiscal with a status code. Nothing is written to standard output.
Imports System.IO

Public Enum ModelosDeImpresoras
    MODELO_614 = 1
    MODELO_615 = 2
    MODELO_715 = 3
    MODELO_P320 = 4
    MODELO_P441 = 5
End Enum

Public Enum DocumentosFiscales
    FACTURA_A = 1
    FACTURA_B = 2
    TICKET_FACTURA_A = 3
    TICKET_FACTURA_B = 4
End Enum

Public Enum DocumentosNoFiscales
    NOTA_CREDITO_A = 1
    NOTA_CREDITO_B = 2
    TICKET_NOTA_CREDITO_A = 3
    TICKET_NOTA_CREDITO_B = 4
End Enum

Public Enum TiposDeResponsabilidades
    RESPONSABLE_INSCRIPTO = 1
    RESPONSABLE_NO_INSCRIPTO = 2
    RESPONSABLE_EXENTO = 3
    CONSUMIDOR_FINAL = 4
    MONOTRIBUTO = 5
End Enum

Public Enum TiposDeDocumento
    TIPO_NINGUNO = 0
    TIPO_CUIT = 1
    TIPO_CUIL = 2
    TIPO_DNI = 3
    TIPO_PASAPORTE = 4
End Enum

Public Interface IFiscal
    Sub DatosCliente(nombre As String, documento As String, tipoDocumento As TiposDeDocumento, responsabilidad As TiposDeResponsabilidades, domicilio As String)
    Sub ImprimirPago(texto As String, monto As Double)
    Sub Subtotal(imprimir As Boolean, ParamArray datos() As Object)
    Sub CerrarComprobanteFiscal(Optional copias As Object = Nothing, Optional ByRef numero As Integer = 0)
    Sub ReporteZ(ByRef numero As Object, ParamArray datos() As Object)
    Sub ReporteX(ByRef numero As Object, ParamArray datos() As Object)
    Sub AbrirComprobanteNoFiscal()
    Sub CerrarComprobanteNoFiscal()
End Interface

Public Class HASAR
    Implements IFiscal

    ''' <summary>Status codes raised by ErrorFiscal and described by DescripcionStatusFiscal.</summary>
    Const COMANDO_INVALIDO As Integer = 1, COMPROBANTE_SIN_ITEMS As Integer = 2

    Public Event ErrorFiscal(flags As Integer)
    ''' <summary>
    ''' ErrorImpresora is declared but never raised here, so printer (paper, cover) conditions never
    ''' reach a handler; only ErrorFiscal is raised.
    ''' </summary>
    Public Event ErrorImpresora(flags As Integer)

    ''' <summary>
    ''' Modelo only appears in DescripcionEstadoControlador; no command behaves differently by model
    ''' here.
    ''' </summary>
    Public Property Modelo As ModelosDeImpresoras
    ''' <summary>
    ''' kIVA, ImpuestoInternoPorMonto and ImpuestoInternoFijo are stored but never read in this
    ''' stub, so setting them changes no amount or text, unlike the control, where they govern how
    ''' item prices and internal taxes are taken.
    ''' </summary>
    Public Property kIVA As Boolean
    Public Property Puerto As Integer
    Public Property ImpuestoInternoPorMonto As Boolean
    Public Property ImpuestoInternoFijo As Boolean
    Public Property DocumentoDeReferencia As String
    Public ReadOnly Property UltimoDocumentoFueCancelado As Boolean

    Private carpeta As String
    ''' <summary>Counter of the open document ("" when none) and its number.</summary>
    Private abierto As String = ""
    Private nroAbierto As Integer
    Private lineas As New List(Of String)
    Private cliente As String

    Public Sub Comenzar()
        If Puerto <= 0 Then Throw New Exception("Error de apertura del puerto " & Puerto)
        carpeta = Path.Combine(Path.GetTempPath(), "FiscalPrinterLib", "puerto" & Puerto)
        Directory.CreateDirectory(carpeta)
    End Sub

    Public ReadOnly Property EstadoControlador As Integer
        Get
            ' Only 0 (no document open) or 1 (a document open) is ever returned, not the full
            ' status word of the controller.
            Return If(abierto = "", 0, 1)
        End Get
    End Property

    Public ReadOnly Property DescripcionEstadoControlador As String
        Get
            Return If(abierto = "", "Sin comprobante abierto", "Comprobante " & abierto & " " & nroAbierto & " abierto") & " (" & Modelo.ToString() & ", puerto " & Puerto & ")"
        End Get
    End Property

    Public Function DescripcionStatusFiscal(codigo As Integer) As String
        Select Case codigo
            Case COMANDO_INVALIDO
                Return "Comando no válido para el estado fiscal"
            Case COMPROBANTE_SIN_ITEMS
                Return "El comprobante no tiene ítems"
            Case Else
                Return "Estado fiscal " & codigo
        End Select
    End Function

    Public Function DescripcionStatusImpresor(codigo As Integer) As String
        ' Any code gives the same generic text here; no printer status is decoded.
        Return "Estado de la impresora " & codigo
    End Function

    Public Function UltimoDocumentoFiscalA() As Integer
        Return Contador("A")
    End Function

    Public Function UltimoDocumentoFiscalBC() As Integer
        Return Contador("BC")
    End Function

    Public Sub DatosCliente(nombre As String, documento As String, tipoDocumento As TiposDeDocumento, responsabilidad As TiposDeResponsabilidades, domicilio As String) Implements IFiscal.DatosCliente
        If Valido(abierto = "") Then cliente = "Cliente: " & nombre & " " & tipoDocumento.ToString() & " " & documento & " " & responsabilidad.ToString() & " " & domicilio
    End Sub

    ''' <summary>Opening takes the next number of the document's letter.</summary>
    Public Sub AbrirComprobanteFiscal(tipo As DocumentosFiscales)
        If Valido(abierto = "" AndAlso [Enum].IsDefined(GetType(DocumentosFiscales), tipo)) Then
            Abrir(If(tipo = DocumentosFiscales.FACTURA_A OrElse tipo = DocumentosFiscales.TICKET_FACTURA_A, "A", "BC"), tipo.ToString())
        End If
    End Sub

    ''' <summary>Opens a credit note (a non-fiscal homologated document) referenced to DocumentoDeReferencia.</summary>
    Public Sub AbrirDNFH(tipo As DocumentosNoFiscales)
        If Valido(abierto = "" AndAlso [Enum].IsDefined(GetType(DocumentosNoFiscales), tipo)) Then
            Abrir("NC_" & tipo.ToString(), tipo.ToString() & " referido a " & DocumentoDeReferencia)
        End If
    End Sub

    Public Sub CerrarDNFH(Optional copias As Object = Nothing, Optional ByRef numero As Integer = 0)
        CerrarComprobanteFiscal(copias, numero)
    End Sub

    Public Sub AbrirComprobanteNoFiscal() Implements IFiscal.AbrirComprobanteNoFiscal
        If Valido(abierto = "") Then Abrir("NO_FISCAL", "NO FISCAL")
    End Sub

    Public Sub ImprimirTextoFiscal(texto As String)
        If Valido(abierto <> "" AndAlso abierto <> "NO_FISCAL") Then lineas.Add(texto)
    End Sub

    Public Sub ImprimirTextoNoFiscal(texto As String)
        If Valido(abierto = "NO_FISCAL") Then lineas.Add(texto)
    End Sub

    Public Sub ImprimirItem(descripcion As String, cantidad As Double, precio As Double, iva As Double, impuestoInterno As Double)
        ' impuestoInterno is ignored and no totals are computed; only the description, quantity,
        ' price and IVA rate are written to the journal.
        If Valido(abierto <> "" AndAlso abierto <> "NO_FISCAL") Then lineas.Add(descripcion & " " & cantidad & " x " & precio.ToString("0.00") & " (" & iva & "%)")
    End Sub

    Public Sub EspecificarPercepcionGlobal(nombre As String, importe As Double)
        If Valido(abierto <> "" AndAlso abierto <> "NO_FISCAL") Then lineas.Add(nombre & " " & importe.ToString("0.00"))
    End Sub

    Public Sub ImprimirPago(texto As String, monto As Double) Implements IFiscal.ImprimirPago
        If Valido(abierto <> "" AndAlso abierto <> "NO_FISCAL") AndAlso ConItems() Then lineas.Add(texto & " " & monto.ToString("0.00"))
    End Sub

    Public Sub Subtotal(imprimir As Boolean, ParamArray datos() As Object) Implements IFiscal.Subtotal
        If Valido(abierto <> "") AndAlso imprimir Then lineas.Add("Subtotal")
    End Sub

    ''' <summary>Writes the open document to the journal; numero receives its number.</summary>
    Public Sub CerrarComprobanteFiscal(Optional copias As Object = Nothing, Optional ByRef numero As Integer = 0) Implements IFiscal.CerrarComprobanteFiscal
        ' copias is ignored, so a single entry is journaled whatever number of copies is asked
        ' for.
        If Valido(abierto <> "" AndAlso abierto <> "NO_FISCAL") AndAlso ConItems() Then Cerrar(numero)
    End Sub

    Public Sub CerrarComprobanteNoFiscal() Implements IFiscal.CerrarComprobanteNoFiscal
        If Valido(abierto = "NO_FISCAL") Then Cerrar(0)
    End Sub

    Public Sub ReporteZ(ByRef numero As Object, ParamArray datos() As Object) Implements IFiscal.ReporteZ
        Reporte("Z", numero)
    End Sub

    Public Sub ReporteX(ByRef numero As Object, ParamArray datos() As Object) Implements IFiscal.ReporteX
        Reporte("X", numero)
    End Sub

    ''' <summary>Cancels the open document, if any; its number stays used.</summary>
    Public Sub TratarDeCancelarTodo()
        Conectada()
        If abierto <> "" Then
            Diario(abierto & " " & nroAbierto & " CANCELADO")
            _UltimoDocumentoFueCancelado = True
        End If
        abierto = ""
        cliente = Nothing
    End Sub

    Public Sub Abortar()
        TratarDeCancelarTodo()
    End Sub

    Private Sub Abrir(clave As String, titulo As String)
        abierto = clave
        nroAbierto = Contador(clave) + 1
        Guardar(clave, nroAbierto)
        lineas.Clear()
        lineas.Add(titulo)
        If cliente IsNot Nothing Then lineas.Add(cliente)
    End Sub

    Private Sub Cerrar(ByRef nro As Integer)
        Diario(abierto & " " & nroAbierto & vbLf & String.Join(vbLf, lineas))
        nro = nroAbierto
        abierto = ""
        cliente = Nothing
        _UltimoDocumentoFueCancelado = False
    End Sub

    Private Sub Reporte(tipo As String, ByRef nro As Object)
        If Valido(abierto = "") Then
            Dim numero As Integer = Contador(tipo) + 1
            If tipo = "Z" Then Guardar(tipo, numero)
            Diario("REPORTE " & tipo & " " & numero & vbLf & "Último A: " & Contador("A") & " Último B/C: " & Contador("BC"))
            nro = numero
        End If
    End Sub

    ''' <summary>False, after raising ErrorFiscal, when the printer refuses the command.</summary>
    Private Function Valido(condicion As Boolean) As Boolean
        Conectada()
        If Not condicion Then RaiseEvent ErrorFiscal(COMANDO_INVALIDO)
        Return condicion
    End Function

    Private Function ConItems() As Boolean
        If lineas.Any(Function(l) l.Contains(" x ")) Then Return True
        RaiseEvent ErrorFiscal(COMPROBANTE_SIN_ITEMS)
        Return False
    End Function

    Private Sub Conectada()
        If carpeta Is Nothing Then Throw New Exception("Error de apertura: no se llamó a Comenzar")
    End Sub

    Private Function Contador(clave As String) As Integer
        Conectada()
        Dim archivo As String = Path.Combine(carpeta, "contadores.txt")
        If Not File.Exists(archivo) Then Return 0
        Dim linea As String = File.ReadAllLines(archivo).FirstOrDefault(Function(l) l.StartsWith(clave & "="))
        Return If(linea Is Nothing, 0, CInt(linea.Substring(clave.Length + 1)))
    End Function

    Private Sub Guardar(clave As String, valor As Integer)
        Dim archivo As String = Path.Combine(carpeta, "contadores.txt")
        Dim lineas As List(Of String) = If(File.Exists(archivo), File.ReadAllLines(archivo).Where(Function(l) Not l.StartsWith(clave & "=")).ToList(), New List(Of String))
        lineas.Add(clave & "=" & valor)
        File.WriteAllLines(archivo, lineas)
    End Sub

    Private Sub Diario(texto As String)
        File.AppendAllText(Path.Combine(carpeta, "diario.txt"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & texto & vbLf & vbLf)
    End Sub
End Class

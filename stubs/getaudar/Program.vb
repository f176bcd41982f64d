' Stand-in for the vendor's audit tool getaudar.exe that 005_HAS2GDLL runs for the electronic
' report: getaudar -p "<IP>" [-r <port>] -i xml -a <yyMMdd> <yyMMdd>. It reads the journal of the
' printer at that IP through the hfl.argentina stand-in and writes it as an XML file in the current
' folder. Errors are written to standard output, where HAS2GDLL looks for the word "error".
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports hfl.argentina

Module Program
    Function Main(args As String()) As Integer
        Try
            Dim ip As String = Valor(args, "-p")
            Dim puerto As String = Valor(args, "-r")
            Dim desde As Date = Date.ParseExact(Valor(args, "-a"), "yyMMdd", CultureInfo.InvariantCulture)
            Dim hasta As Date = Date.ParseExact(args(Array.IndexOf(args, "-a") + 2), "yyMMdd", CultureInfo.InvariantCulture)
            Dim impresora As New HasarImpresoraFiscalRG3561
            impresora.conectar(ip, If(puerto Is Nothing, 0, CInt(puerto)))
            Dim reporte As New XElement("reporte", New XAttribute("impresora", ip), New XAttribute("desde", desde.ToString("yyyy-MM-dd")), New XAttribute("hasta", hasta.ToString("yyyy-MM-dd")))
            Dim bloque As HasarImpresoraFiscalRG3561.RespuestaObtenerPrimerBloqueReporteElectronico = impresora.ObtenerPrimerBloqueReporteElectronico(desde, hasta, HasarImpresoraFiscalRG3561.TiposReporteAFIP.REPORTE_ELECTRONICO)
            Do While bloque.getRegistro = HasarImpresoraFiscalRG3561.IdentificadorBloque.BLOQUE_INFORMACION
                reporte.Add(New XElement("bloque", bloque.getInformacion()))
                bloque = impresora.ObtenerSiguienteBloqueReporteElectronico()
            Loop
            reporte.Save(Path.Combine(Directory.GetCurrentDirectory(), "reporte_" & desde.ToString("yyMMdd") & "_" & hasta.ToString("yyMMdd") & "." & Valor(args, "-i")))
            Return 0
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Valor(args As String(), opcion As String) As String
        Dim i As Integer = Array.IndexOf(args, opcion)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
    End Function
End Module

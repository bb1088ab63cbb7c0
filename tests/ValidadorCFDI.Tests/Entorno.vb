' Lo que comparten las pruebas: las llaves y certificados del emisor y del PAC hechos con openssl,
' el sustituto de ConsultaCFDIService en un puerto libre, facturas selladas y timbradas, y copias del programa.
Public Class Entorno
    Implements IDisposable

    Public Const UuidVigente As String = "6128396F-C09B-4EC6-8699-43C5A3B12F34"
    Public Const UuidCancelado As String = "0D7A7C6E-2F55-4C3B-9A0F-6B1D2C3E4F50"
    ''' <summary>
    ''' Unique temp folder per fixture; every key, certificate, registry and program copy lives
    ''' under it, and Dispose deletes it recursively.
    ''' </summary>
    Public ReadOnly Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "ValidadorCFDI." & Guid.NewGuid().ToString("N"))
    Public ReadOnly Puerto As Integer = PuertoLibre()
    Private ReadOnly servicio As Process

    Public Sub New()
        IO.Directory.CreateDirectory(Carpeta)
        ' In openssl's -subj syntax the backslash keeps the slash inside the x500UniqueIdentifier
        ' value instead of starting a new field; the ampersand in CN feeds the escaping test.
        Certificado("emisor", "/CN=ESCUELA KEMPER URGATE & CIA/O=ESCUELA KEMPER URGATE SA/x500UniqueIdentifier=EKU9003173C9 \/ XIQB891116QE4", "30001000000500003416")
        ' This serial matches NoCertificadoSAT in Factura and the file name that Programa gives
        ' the certificate under CertificadosPAC.
        Certificado("pac", "/CN=SAT/O=PAC DE PRUEBA SA/x500UniqueIdentifier=SPR190613I52", "00001000000509846663")
        ' The second line is lower-cased and totals 116.000, so it only matches through the stub's
        ' case-insensitive UUID check and decimal parse, where 116.000 and 116.00 both become 116.
        IO.File.WriteAllText(Ruta("registro.txt"), UuidVigente & "|EKU9003173C9|XAXX010101000|116|Vigente" & vbLf &
                             UuidCancelado.ToLower() & "|EKU9003173C9|XAXX010101000|116.000|Cancelado" & vbLf)
        ' Runs the stub under mono with the port and the registry path, each quoted.
        servicio = Process.Start(New ProcessStartInfo("mono", $"""{Origen("ConsultaCFDIService.exe")}"" {Puerto} ""{Ruta("registro.txt")}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The stub prints its address only after HttpListener.Start, so this blocking read keeps
        ' tests from querying before the port is open.
        servicio.StandardOutput.ReadLine() 'escucha ya
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        servicio.Kill()
        IO.Directory.Delete(Carpeta, True)
    End Sub

    Public Shared Function PuertoLibre() As Integer
        ' Port 0 lets the system pick a free loopback port, released at once for the caller; tests
        ' also use such a port as an address where nothing listens.
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        escucha.Start()
        PuertoLibre = CType(escucha.LocalEndpoint, Net.IPEndPoint).Port
        escucha.Stop()
    End Function

    Private Function Ruta(ByVal nombre As String) As String
        Return IO.Path.Combine(Carpeta, nombre)
    End Function

    Private Shared Function Origen(ByVal nombre As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nombre)
    End Function

    Private Sub Openssl(ByVal argumentos As String)
        Dim proceso As Process = Process.Start(New ProcessStartInfo("openssl", argumentos) With {.WorkingDirectory = Carpeta, .UseShellExecute = False, .RedirectStandardError = True})
        ' Stderr is drained before WaitForExit so openssl cannot block on a full pipe.
        proceso.StandardError.ReadToEnd()
        proceso.WaitForExit()
    End Sub

    'El número de serie guarda los dígitos ASCII del NoCertificado
    Private Sub Certificado(ByVal nombre As String, ByVal sujeto As String, ByVal noCertificado As String)
        ' Each character becomes its code in two hex digits, e.g. "3000" gives "33303030", so the
        ' serial's bytes are the ASCII digits of noCertificado.
        Dim serie As String = String.Concat(noCertificado.Select(Function(c) AscW(c).ToString("x2")))
        Openssl($"req -x509 -newkey rsa:2048 -nodes -days 3650 -keyout {nombre}.key -outform DER -out {nombre}.cer -subj ""{sujeto}"" -set_serial 0x{serie}")
    End Sub

    'La cadena de design.md: || y los valores de los atributos en orden del documento, unidos por |, y ||
    Private Shared Function Cadena(ByVal atributos As XmlNodeList, ByVal excluidos As String()) As String
        Dim valores As New List(Of String)
        For Each atributo As XmlAttribute In atributos
            If atributo.Prefix <> "xsi" AndAlso Not excluidos.Contains(atributo.Name.ToLower()) Then valores.Add(Text.RegularExpressions.Regex.Replace(atributo.Value.Trim(), "\s+", " "))
        Next
        Return "||" & String.Join("|", valores) & "||"
    End Function

    Public Shared Function CadenaOriginal(ByVal doc As XmlDocument) As String
        ' Every attribute not on TimbreFiscalDigital, in document order, minus Sello and
        ' Certificado; tests compare the program's CadenaOriginal with this.
        Return Cadena(doc.SelectNodes("//@*[not(parent::*[local-name()='TimbreFiscalDigital'])]"), {"sello", "certificado"})
    End Function

    Public Shared Function CadenaTimbre(ByVal doc As XmlDocument) As String
        ' Timbre attributes minus SelloSAT and the xsi:schemaLocation, so SelloCFD is included and
        ' must be set before the PAC seal is made.
        Return Cadena(doc.SelectNodes("//*[local-name()='TimbreFiscalDigital']/@*"), {"sellosat"})
    End Function

    Private Function Sellar(ByVal llave As String, ByVal cadena As String) As String
        IO.File.WriteAllText(Ruta("cadena.txt"), cadena)
        ' SHA-256 RSA signature over the file; WriteAllText writes UTF-8 without a byte order
        ' mark, so the signed bytes are the UTF-8 text.
        Openssl($"dgst -sha256 -sign {llave}.key -out sello.bin cadena.txt")
        Return Convert.ToBase64String(IO.File.ReadAllBytes(Ruta("sello.bin")))
    End Function

    Public Function Factura(Optional ByVal version As String = "4.0", Optional ByVal uuid As String = UuidVigente, Optional ByVal fecha As Date? = Nothing, Optional ByVal fechaTimbrado As Date? = Nothing) As String
        Dim doc As New XmlDocument()
        ' The namespace takes the version's first character, so "4.0" gives cfd/4 and "3.3" gives
        ' cfd/3; the three seals start empty and are filled below.
        doc.LoadXml($"<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/{version(0)}"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" Version=""{version}"" Serie=""A"" Folio=""1"" " &
            $"Fecha=""{If(fecha, Date.Now):yyyy-MM-ddTHH:mm:ss}"" Sello="""" NoCertificado=""30001000000500003416"" Certificado=""{Convert.ToBase64String(IO.File.ReadAllBytes(Ruta("emisor.cer")))}"" " &
            "SubTotal=""100.00"" Moneda=""MXN"" Total=""116.00"" TipoDeComprobante=""I"" LugarExpedicion=""64000"">" &
            "<cfdi:Emisor Rfc=""EKU9003173C9"" Nombre=""ESCUELA KEMPER URGATE"" RegimenFiscal=""601""/><cfdi:Receptor Rfc=""XAXX010101000"" Nombre=""PUBLICO EN GENERAL"" UsoCFDI=""S01""/>" &
            "<cfdi:Conceptos><cfdi:Concepto ClaveProdServ=""01010101"" Cantidad=""1"" ClaveUnidad=""H87"" Descripcion="" Servicio  de prueba "" ValorUnitario=""100.00"" Importe=""100.00""/></cfdi:Conceptos>" &
            "<cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" xsi:schemaLocation=""http://www.sat.gob.mx/TimbreFiscalDigital TimbreFiscalDigitalv11.xsd"" " &
            $"Version=""1.1"" UUID=""{uuid}"" FechaTimbrado=""{If(fechaTimbrado, Date.Now):yyyy-MM-ddTHH:mm:ss}"" RfcProvCertif=""SPR190613I52"" SelloCFD="""" NoCertificadoSAT=""00001000000509846663"" SelloSAT=""""/></cfdi:Complemento></cfdi:Comprobante>")
        Dim timbre As XmlElement = doc.GetElementsByTagName("tfd:TimbreFiscalDigital")(0)
        ' With uuid Nothing the attribute first renders as UUID="" and is removed here, before
        ' sealing, so both seals cover the timbre without it.
        If uuid Is Nothing Then timbre.RemoveAttribute("UUID")
        ' The emisor seal comes first; its cadena skips timbre attributes, so the still-empty
        ' timbre seals do not affect it.
        doc.DocumentElement.SetAttribute("Sello", Sellar("emisor", CadenaOriginal(doc)))
        timbre.SetAttribute("SelloCFD", doc.DocumentElement.GetAttribute("Sello"))
        ' The PAC seal is made last because its cadena contains SelloCFD, copied from Sello just
        ' above.
        timbre.SetAttribute("SelloSAT", Sellar("pac", CadenaTimbre(doc)))
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & doc.OuterXml
    End Function

    'Una copia del programa con su propio ValidadorCFDI.ini, CertificadosPAC y config
    Public Function Programa(Optional ByVal ini As String = "USARFIRMASAT=0", Optional ByVal conPac As Boolean = True, Optional ByVal puertoSat As Integer = 0) As String
        Dim destino As String = Ruta(Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(destino, "XSLT"))
        IO.Directory.CreateDirectory(IO.Path.Combine(destino, "CertificadosPAC"))
        ' XSLT files are listed as relative paths under XSLT so the same string works for the
        ' source folder and the copy.
        For Each archivo As String In {"ValidadorCFDI.exe", "FirmaSAT.dll", "openssl.exe"}.Concat(IO.Directory.GetFiles(Origen("XSLT")).Select(Function(f) IO.Path.Combine("XSLT", IO.Path.GetFileName(f))))
            IO.File.Copy(Origen(archivo), IO.Path.Combine(destino, archivo))
        Next
        IO.File.WriteAllText(IO.Path.Combine(destino, "ValidadorCFDI.ini"), ini)
        IO.File.WriteAllText(IO.Path.Combine(destino, "ValidadorCFDI.exe.config"), "<configuration><appSettings><add key=""ConsultaCFDIService"" " &
                             $"value=""http://127.0.0.1:{If(puertoSat = 0, Puerto, puertoSat)}/ConsultaCFDIService.svc""/></appSettings></configuration>")
        If conPac Then IO.File.Copy(Ruta("pac.cer"), IO.Path.Combine(destino, "CertificadosPAC", "00001000000509846663.cer"))
        Return destino
    End Function

    Public Shared Function Ejecutar(ByVal programa As String, ParamArray argumentos As String()) As String
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {IO.Path.Combine(programa, "ValidadorCFDI.exe")}.Concat(argumentos).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all makes Mono match file paths ignoring case and accepting backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim proceso As Process = Process.Start(info)
        ' Output is read to the end before WaitForExit so a full pipe cannot stall the child;
        ' trimming allows exact comparisons.
        Ejecutar = proceso.StandardOutput.ReadToEnd().Trim()
        proceso.WaitForExit()
    End Function

    'Guarda la factura junto a una copia nueva del programa y la valida
    Public Function Validar(ByVal factura As String, Optional ByVal ini As String = "USARFIRMASAT=0", Optional ByVal conPac As Boolean = True, Optional ByVal puertoSat As Integer = 0) As String
        Dim programa As String = Me.Programa(ini, conPac, puertoSat)
        IO.File.WriteAllText(IO.Path.Combine(programa, "factura.xml"), factura)
        Return Ejecutar(programa, IO.Path.Combine(programa, "factura.xml"))
    End Function
End Class

''' <summary>
''' Runs the built ValidadorCFDI program end to end on invoices that the shared Entorno fixture
''' seals and stamps, and checks the XML response it prints. Every test works on a fresh program
''' copy from Programa or Validar, so ini settings, PAC certificates and the service address stay
''' per test, while keys, certificates, the registry and the service stub exist once per test class.
''' Most assertions match whole fragments of the response, so they rely on exact element order and
''' text, and the expected cadenas come from the fixture's own builders.
''' </summary>
Public Class ValidadorCFDITests
    Implements IClassFixture(Of Entorno)

    ''' <summary>
    ''' One Entorno per test class, made before the first test and disposed after the last, through
    ''' xUnit's IClassFixture.
    ''' </summary>
    Private ReadOnly entorno As Entorno

    Public Sub New(ByVal entorno As Entorno)
        Me.entorno = entorno
    End Sub

    <Fact>
    Public Sub SinArgumentosOSinArchivoLoDice()
        Dim programa As String = entorno.Programa()
        Assert.Equal("Falta de argumentos", Entorno.Ejecutar(programa))
        Assert.Equal("Verificar la ruta de los archivos", Entorno.Ejecutar(programa, IO.Path.Combine(programa, "no-existe.xml")))
    End Sub

    <Theory>
    <InlineData("4.0", "USARFIRMASAT=0")>
    <InlineData("4.0", "USARFIRMASAT=1")>
    <InlineData("3.3", "USARFIRMASAT=0")>
    Public Sub FacturaSelladaYTimbradaEsValida(ByVal version As String, ByVal ini As String)
        Dim programa As String = entorno.Programa(ini)
        Dim factura As String = IO.Path.Combine(programa, "factura.xml")
        IO.File.WriteAllText(factura, entorno.Factura(version))
        ' The second argument names an output file; the next assertion requires it to hold exactly
        ' what was printed.
        Dim respuesta As String = Entorno.Ejecutar(programa, factura, IO.Path.Combine(programa, "respuesta.xml"))

        Assert.Equal(respuesta, IO.File.ReadAllText(IO.Path.Combine(programa, "respuesta.xml")))
        Dim doc As New XmlDocument()
        doc.Load(factura)
        ' The version appears without its dot, e.g. "4.0" as 40 and "3.3" as 33.
        Assert.Contains($"<Version>{version.Replace(".", "")}</Version><Codificacion>UTF8</Codificacion><ValidacionEstructura>Valido</ValidacionEstructura><ValidacionSelloCFD>Valido</ValidacionSelloCFD>", respuesta)
        Assert.Contains("<CadenaOriginal>" & Entorno.CadenaOriginal(doc) & "</CadenaOriginal>", respuesta)
        Assert.Contains("<CertificadoReportado>30001000000500003416</CertificadoReportado><CertificadoUsado>30001000000500003416</CertificadoUsado>", respuesta)
        Assert.Matches("<NombreEmisor>.*O=ESCUELA KEMPER URGATE SA.*</NombreEmisor>", respuesta)
        Assert.Contains("<TFDCadenaOriginal>" & Entorno.CadenaTimbre(doc) & "</TFDCadenaOriginal>", respuesta)
        Assert.Contains("<CertificadoUsado>SPR190613I52</CertificadoUsado>", respuesta)
        Assert.Contains("<PacCertificador>PAC DE PRUEBA SA</PacCertificador></CertificadoPac><ValidacionSelloSAT>Valido</ValidacionSelloSAT>", respuesta)
        ' FechaTimbrado is expected as today's date because Factura stamps Date.Now by default;
        ' Total stays as written in the invoice.
        Assert.EndsWith("<EstadoCFDI>Vigente</EstadoCFDI><FechaTimbrado>" & Date.Today.ToString("yyyy-MM-dd") & "</FechaTimbrado><Total>116.00</Total><Moneda>MXN</Moneda><TipoCambio></TipoCambio><Ok></Ok><OkRef></OkRef></ValidacionCFDI>", respuesta)
    End Sub

    <Fact>
    Public Sub SellosAlteradosSonInvalidos()
        Dim factura As String = entorno.Factura()
        ' Raising Total after sealing breaks only the CFD seal, because the timbre's cadena does
        ' not contain Total.
        Assert.Contains("<ValidacionSelloCFD>Invalido</ValidacionSelloCFD>", entorno.Validar(factura.Replace("Total=""116.00""", "Total=""117.00""")))
        ' 256 zero bytes, the length of an RSA-2048 signature, replace SelloSAT and leave the CFD
        ' seal intact.
        Dim otroSello As String = Text.RegularExpressions.Regex.Replace(factura, "SelloSAT=""[^""]*""", "SelloSAT=""" & Convert.ToBase64String(New Byte(255) {}) & """")
        Assert.Contains("<ValidacionSelloSAT>Invalido</ValidacionSelloSAT>", entorno.Validar(otroSello))
    End Sub

    <Fact>
    Public Sub SinPoderEscribirElSelloNoDaVeredicto()
        Dim programa As String = entorno.Programa()
        Dim archivo As String = IO.Path.Combine(programa, "factura.xml")
        IO.File.WriteAllText(archivo, entorno.Factura())
        ' A folder named sello.txt blocks the program from writing that file; the response must
        ' then omit the seal verdict and report Ok 300.
        IO.Directory.CreateDirectory(IO.Path.Combine(programa, "sello.txt"))
        Dim respuesta As String = Entorno.Ejecutar(programa, archivo)
        Assert.DoesNotContain("<ValidacionSelloCFD>", respuesta)
        Assert.Contains("<Ok>300</Ok>", respuesta)
    End Sub

    <Fact>
    Public Sub FacturaQueNoEstaEnUtf8LoDice()
        Dim programa As String = entorno.Programa()
        Dim archivo As String = IO.Path.Combine(programa, "factura.xml")
        ' Encoding.Unicode writes UTF-16 with a byte order mark, matching the edited declaration.
        IO.File.WriteAllText(archivo, entorno.Factura().Replace("encoding=""UTF-8""", "encoding=""UTF-16"""), Text.Encoding.Unicode)
        Dim respuesta As String = Entorno.Ejecutar(programa, archivo)
        Assert.DoesNotContain("<Codificacion>", respuesta)
        Assert.Contains("<Ok>1</Ok><OkRef>El documento XML no se encuentra en codificaión UTF8</OkRef>", respuesta)
    End Sub

    <Theory>
    <InlineData("USARFIRMASAT=0")>
    <InlineData("USARFIRMASAT=1")>
    Public Sub RfcConAmpersandDaUnaRespuestaBienFormada(ByVal ini As String)
        Dim respuesta As New XmlDocument()
        ' &amp; in the attribute means the value E&U9003173C9; LoadXml throws unless the program
        ' escapes it again in its response.
        respuesta.LoadXml(entorno.Validar(entorno.Factura().Replace("Rfc=""EKU9003173C9""", "Rfc=""E&amp;U9003173C9"""), ini))
        Assert.Equal("E&U9003173C9", respuesta.SelectSingleNode("//RfcEmisor").InnerText)
        Assert.Contains("|E&U9003173C9|", respuesta.SelectSingleNode("//CadenaOriginal").InnerText)
        Assert.Contains("URGATE & CIA", respuesta.SelectSingleNode("//NombreEmisor").InnerText)
    End Sub

    <Fact>
    Public Sub TimbreSinUuidEsInvalidoYReintentarUsaLaOtraValidacion()
        Dim factura As String = entorno.Factura(uuid:=Nothing)
        Assert.Contains("<ValidacionEstructura>Invalido</ValidacionEstructura>", entorno.Validar(factura))
        ' A second ini line turns on REINTENTAR_VALIDACION; the same UUID-less invoice must then
        ' pass and end without Ok codes.
        Dim reintento As String = entorno.Validar(factura, "USARFIRMASAT=0" & vbLf & "REINTENTAR_VALIDACION=1")
        Assert.Contains("<ValidacionEstructura>Valido</ValidacionEstructura>", reintento)
        Assert.EndsWith("<Ok></Ok><OkRef></OkRef></ValidacionCFDI>", reintento)
    End Sub

    <Fact>
    Public Sub CertificadosFaltantesOFueraDeVigencia()
        Assert.Contains("<CertificadoPac>Los datos del Pac 00001000000509846663 no estan disponibles</CertificadoPac>", entorno.Validar(entorno.Factura(), conPac:=False))
        ' A Fecha 20 years back falls before the emisor certificate's NotBefore, since openssl
        ' makes it valid from now on.
        Assert.Contains("<Ok>201</Ok>", entorno.Validar(entorno.Factura(fecha:=Date.Now.AddYears(-20))))
    End Sub

    <Fact>
    Public Sub EstadoDelUuidEnElSat()
        Assert.Contains("<EstadoCFDI>Cancelado</EstadoCFDI>", entorno.Validar(entorno.Factura(uuid:=Entorno.UuidCancelado)))
        ' A random UUID is absent from the registry, so the stub answers No Encontrado.
        Dim noEncontrado As String = entorno.Validar(entorno.Factura(uuid:=Guid.NewGuid().ToString(), fechaTimbrado:=Date.Now.AddHours(-73)))
        Assert.Contains("<EstadoCFDI>No Encontrado</EstadoCFDI>", noEncontrado)
        Assert.Contains("<Ok>300</Ok>", noEncontrado)
        ' A freshly freed port has no listener, so the query fails: EstadoCFDI stays empty and Ok
        ' 5 carries a message.
        Assert.Matches("<EstadoCFDI></EstadoCFDI>.*<Ok>5</Ok><OkRef>\w.*</OkRef>", entorno.Validar(entorno.Factura(), puertoSat:=Entorno.PuertoLibre()))
    End Sub
End Class

Imports System.Xml.Schema
Imports System.Net
Imports System.Text
Imports System.Windows.Forms


Namespace ValidadorCFDI
Module ValidadorCFDI
    ''' <summary>
    ''' Response document that Validar builds by inserting elements just before its closing
    ''' ValidacionCFDI tag; Main prints it and can also write it to a file.
    ''' </summary>
    Dim XmlRespuesta As String
    ''' <summary>
    ''' Status code held as text; empty means no problem was recorded. Integer codes assigned
    ''' elsewhere (110, 200, 201, 300 and others) are stored as their decimal text, and any
    ''' non-empty value makes Main retry when retrying is enabled.
    ''' </summary>
    Dim ok As String
    ''' <summary>
    ''' Readable reason paired with ok. Most handlers prepend or append to it rather than replace
    ''' it, so one run can collect several messages.
    ''' </summary>
    Dim okRef As String
    Dim mRutaArchivo As String
    ''' <summary>
    ''' End of the timbre certificate's validity, written by DatosCertificadoPac and used there for
    ''' the range check.
    ''' </summary>
    Dim fechaHastaPac As Date
    ''' <summary>
    ''' Result of schema validation: validaEstructura sets it True before reading, and
    ''' ValidationCallBack clears it on each reported problem.
    ''' </summary>
    Dim m_Success As Boolean
    ''' <summary>
    ''' Original string produced by ValidaSello. Validar reads it on the path that does not use
    ''' FirmaSAT, so ValidaSello must run first.
    ''' </summary>
    Dim m_CadenaOriginal As String
    ''' <summary>
    ''' Set by Validar to True when the receipt version is 30 or higher; this enables the timbre
    ''' seal check.
    ''' </summary>
    Dim ValidarTFD As Boolean
    ''' <summary>
    ''' Entry point. Expects the XML path as the first argument and an optional second argument
    ''' naming a file for the response, and needs a CertificadosPAC folder beside the executable.
    ''' Reads two INI switches, runs Validar, may run it again with the other engine, and prints
    ''' either the response or an error message to the console.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim arg1 As String
        Dim mrutaCer As String
        Dim MusarfirmaSat As Boolean = False
        Dim reintentar As Boolean = False
        Dim xmlDoc As String
        Dim bValidaBR As Boolean = False

        Try

            ' LeerIni returns a Byte; any non-zero digit becomes True when stored in the Boolean,
            ' and a missing key gives False.
            MusarfirmaSat = LeerIni("USARFIRMASAT")
            reintentar = LeerIni("REINTENTAR_VALIDACION")

            'Se establece el protocolo de seguridad para la conexión
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' With no arguments nothing is validated and only the message is printed.
            If args.Length > 0 Then
                arg1 = args(0)
                mrutaCer = Application.StartupPath & "\CertificadosPAC"


                ' And evaluates both checks; if either the XML file or the certificates folder is
                ' missing, the fallback message is printed.
                If IO.File.Exists(arg1) And IO.Directory.Exists(mrutaCer) Then
                    mRutaArchivo = arg1
                    xmlDoc = IO.File.ReadAllText(mRutaArchivo)
                    ' IndexOf is zero-based, so a declaration at index 0 or 1 is left alone. Only
                    ' two or more characters of leading content before "<?xml" cause the trim.
                    Dim posRet As Integer = xmlDoc.IndexOf("<?xml")
                    If posRet > 1 Then
                        xmlDoc = xmlDoc.Remove(0, posRet)
                        ' The trimmed text is written back over the input file itself, without a
                        ' byte order mark. Validar and the FirmaSAT calls read the file from disk,
                        ' not this string.
                        ConstruirArchivoTextoSinBom(mRutaArchivo, xmlDoc)
                        xmlDoc = IO.File.ReadAllText(mRutaArchivo)
                    End If

                    ' Only the flag is used after this block; the cleaned string is not passed on,
                    ' and Validar reads the file again. A true flag makes Validar skip
                    ' verification of the timbre seal.
                    If xmlDoc.IndexOf("&#xD;") > 0 Or xmlDoc.IndexOf("&#xA;") > 0 Or xmlDoc.IndexOf("o;") > 0 Then
                        xmlDoc = Replace(xmlDoc, "&#xD;", "")
                        xmlDoc = Replace(xmlDoc, "&#xA;", "")
                        xmlDoc = Replace(xmlDoc, "o;", "")
                        bValidaBR = True
                    End If

                    ' The first pass uses the engine chosen by USARFIRMASAT: FirmaSAT library
                    ' calls when true, and local XSD checks plus openssl otherwise.
                    Validar(arg1, mrutaCer, MusarfirmaSat, bValidaBR)

                    ' A non-empty ok after the first pass means some check recorded a code. With
                    ' REINTENTAR_VALIDACION set, the shared state is cleared and the document is
                    ' validated again with the opposite engine, and that result replaces the first
                    ' one entirely.
                    If ok <> "" And reintentar Then
                        ok = ""
                        okRef = ""
                        XmlRespuesta = ""
                        MusarfirmaSat = Not MusarfirmaSat
                        Validar(arg1, mrutaCer, MusarfirmaSat, bValidaBR)
                    End If

                    ' A file is written only when there are exactly two arguments; more arguments
                    ' mean no file. The file is UTF-8 with a byte order mark.
                    If args.Length = 2 Then
                        ConstruirArchivoTexto(args(1), XmlRespuesta)
                    End If
                    ' Printed whether or not writing the file succeeded.
                    Console.WriteLine(XmlRespuesta)
                Else
                    Console.WriteLine("Verificar la ruta de los archivos")
                End If
            Else
                Console.WriteLine("Falta de argumentos")
            End If

        Catch ex As Exception
            ' Catches exceptions raised outside Validar, such as an unreadable INI file or a
            ' non-digit setting. Validar catches its own errors and reports them inside the
            ' response.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a one-character numeric setting from ValidadorCFDI.ini in the executable folder. It
    ''' loads the whole file, finds the first "KEY=" and converts the single character after the
    ''' equals sign to a Byte. Example: with "USARFIRMASAT=1" at index 0, lPos is 12 + 2 = 14, aPos
    ''' becomes 14, and Mid at one-based position 14 returns "1". A missing key returns 0; a
    ''' non-digit character makes Convert.ToByte throw.
    ''' </summary>
    Public Function LeerIni(ByVal que_valor As String) As Byte
        Dim valBooleano As Byte = 0
        ' The constructor throws if the INI file does not exist; the exception reaches the handler
        ' in Main or in Validar.
        Dim objReader As New System.IO.StreamReader(Application.StartupPath & "\ValidadorCFDI.ini")
        Dim sLine As String = ""
        Dim strValores As String
        Dim aPos As Integer
        Dim strValor As String

        Dim lPos As Integer = 0

        sLine = objReader.ReadToEnd()
        objReader.Close()

        If Not sLine Is Nothing Then

            strValores = sLine
            ' The +2 turns the zero-based index of the key into the one-based position Mid needs
            ' for the character after "=": one for the equals sign and one for the change of base.
            lPos = Len(que_valor) + 2
            ' This is a plain text search, so the first textual match is used even if it sits
            ' inside another key or a comment.
            aPos = strValores.IndexOf(que_valor + "=")
            If aPos >= 0 Then
                aPos = aPos + lPos
                strValor = Mid(strValores, aPos, 1)
                valBooleano = Convert.ToByte(strValor)
            End If
        End If
        Return valBooleano
    End Function

    ''' <summary>
    ''' Runs every check on one CFDI file and builds XmlRespuesta. It resets shared state, reads
    ''' attributes by version, then adds, in order: encoding, schema, emitter seal, original string,
    ''' emitter certificate, timbre original string, PAC certificate and seal, SAT status and extra
    ''' data. Errors set ok and okRef, and the Finally block always appends both last. A true
    ''' TFDTieneCaracter skips the timbre seal block.
    ''' </summary>
    Public Sub Validar(ByVal mRutaArchivo As String, ByVal mrutaCer As String, ByVal musarfirmaSat As Boolean, ByVal TFDTieneCaracter As Boolean)

        Dim strOriginal As String
        Dim codigoEstructura As Long
        Dim version As String
        Dim objReader As System.IO.StreamReader
        Dim cadenaOriginal As String
        Dim rfcEmisor As String
        Dim indice As Long
        Dim uuid As String
        Dim rfcReceptor As String
        Dim total As String
        Dim cadenauuid As String
        Dim cadenaOriginalTfd As String = ""
        Dim fechacomprobante As String
        Dim fechatimbrado As Date
        Dim estadoCfdi As String
        Dim omitirValidarXsd As Boolean = False
        Dim obtenerValidez As Long
        Dim validarCert As Boolean
        Dim serieCertificado As String
        Try
            ' Clears ok, okRef and the response so that a retry from Main starts from an empty
            ' state.
            InicializaVariables()

            'Se establece el protocolo de seguridad para la conexión
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'Validamos el comprobante utilizando la librería diFirmaSatNet
            'Se abre el archivo xml
            strOriginal = System.IO.File.ReadAllText(mRutaArchivo)
            ' Opened only to detect the file's encoding later; it is closed right after that
            ' check.
            objReader = New System.IO.StreamReader(mRutaArchivo)

            ' LeerIni's Byte is stored in a Boolean, so any non-zero digit skips the schema check.
            omitirValidarXsd = LeerIni("OMITIR_VALIDAR_XSD")

            ' Skeleton that every later step fills by inserting text just before the closing tag.
            ' That tag must stay unique and last.
            XmlRespuesta = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
                    "<ValidacionCFDI></ValidacionCFDI>"
            ' Receipt version as text, compared with numbers below under late binding. Versions 30
            ' to 32 use lowercase attribute names; 33 and above use capitalized ones.
            version = CStr(FirmaSAT.Sat.XmlReceiptVersion(mRutaArchivo))
            Dim retenciones As Long
            ' Retention documents are found by a text search and always read with lowercase
            ' attribute names. serieCertificado is not read on this path.
            retenciones = strOriginal.IndexOf("retenciones:Retenciones")
            If retenciones > 0 Then
                rfcEmisor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Emisor")
                rfcReceptor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Receptor")
                total = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante")
                uuid = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital")

            Else
                If version >= 30 Then
                    If version >= 30 And version <= 32 Then
                        rfcEmisor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Emisor")
                        rfcReceptor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "rfc", "cfdi:Receptor")
                        total = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante")
                        uuid = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital")
                        serieCertificado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "noCertificadoSAT", "tfd:TimbreFiscalDigital")
                    Else
                        rfcEmisor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Rfc", "cfdi:Emisor")
                        rfcReceptor = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Rfc", "cfdi:Receptor")
                        total = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Total", "Comprobante")
                        uuid = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "UUID", "tfd:TimbreFiscalDigital")
                        serieCertificado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "NoCertificadoSAT", "tfd:TimbreFiscalDigital")
                    End If
                End If
            End If

            ' A false result sets code 110. The check below then skips every validation step, so
            ' only Ok and OkRef are appended.
            validarCert = LeerLlave()

            If validarCert = False Then
                ok = 110
                okRef = "No tiene un archivo de configuración válido. " & okRef
            Else
                okRef = ""
            End If

            ' ok holds text, so the numeric 110 assigned above is compared as "110".
            If ok <> "110" Then


                ValidarTFD = False
                ' The Version element is added only when the library returned a non-empty value.
                If version.Trim.Length > 0 Then
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    ' InStr is one-based, so indice - 1 is the zero-based start of the closing
                    ' tag. In the first skeleton the declaration has 38 characters and the opening
                    ' tag 16, so the closing tag starts at 54: InStr returns 55 and Insert places
                    ' the element at 54, right before it.
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<Version>" & version & "</Version>")
                    If version >= 30 Then
                        ValidarTFD = True
                    Else
                        ValidarTFD = False
                    End If
                End If
                ' Peek makes the reader consume the start of the file, so CurrentEncoding reflects
                ' any byte order mark. Before a read it only reports the default.
                objReader.Peek()
                ' StreamReader defaults to UTF-8, so a file with no byte order mark also passes. A
                ' UTF-16 or UTF-32 mark gives another encoding type and code 1.
                If objReader.CurrentEncoding.GetType.ToString = "System.Text.UTF8Encoding" Then
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<Codificacion>UTF8</Codificacion>")
                Else
                    ok = "1"
                    okRef = "El documento XML no se encuentra en codificaión UTF8"
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    ' The failure pair is written here at once; the Finally block later appends
                    ' another Ok/OkRef pair with the final values.
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<Ok>" & ok & "</Ok><OkRef>" & okRef & "</OkRef>")
                End If
                objReader.Close()

                ' Schema validation runs only when OMITIR_VALIDAR_XSD is 0 or absent; a False
                ' Boolean compares equal to 0.
                If omitirValidarXsd = 0 Then
                    If musarfirmaSat Then
                        'Se realiza la validación de acuerdo a las disposiciones del SAT 
                        codigoEstructura = FirmaSAT.Sat.ValidateXml(mRutaArchivo, FirmaSAT.XmlOption.Default)
                        ' Zero from the library means the structure passed. Any other value is a
                        ' library error code; it is stored in ok and described through
                        ' ErrorLookup.
                        If codigoEstructura = 0 Then
                            'Se ha pasado la validación de acuerdo a las disposiciones del SAT
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionEstructura>Valido</ValidacionEstructura>")
                        Else
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionEstructura>Invalido</ValidacionEstructura>")
                            ok = CStr(codigoEstructura)
                            okRef = okRef & FirmaSAT.General.ErrorLookup(ok)
                        End If
                    Else
                        ' On the local path, validaEstructura's ValidationCallBack sets ok and
                        ' okRef itself, so nothing is recorded here on failure.
                        If validaEstructura(mRutaArchivo) = True Then
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionEstructura>Valido</ValidacionEstructura>")
                        Else
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionEstructura>Invalido</ValidacionEstructura>")
                        End If

                    End If
                End If
                ' FirmaSAT verifies the emitter seal with no certificate file passed. The local
                ' path runs openssl and also fills m_CadenaOriginal as a side effect.
                If musarfirmaSat Then
                    obtenerValidez = FirmaSAT.Sat.VerifySignature(mRutaArchivo, "")
                Else
                    obtenerValidez = ValidaSello(mRutaArchivo)
                End If

                If obtenerValidez = 0 Then
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionSelloCFD>Valido</ValidacionSelloCFD>")
                Else
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionSelloCFD>Invalido</ValidacionSelloCFD>")
                    ' With FirmaSAT the code is a library error code and its description is
                    ' prepended. The local path only returns 0 or 1, so a fixed message replaces
                    ' okRef.
                    If musarfirmaSat Then
                        ok = CStr(obtenerValidez)
                        okRef = FirmaSAT.General.ErrorLookup(ok) & ", " & okRef
                    Else
                        ok = CStr(obtenerValidez)
                        okRef = "Error al validar el sello"
                    End If

                End If

                'Cuando el SAT indica que es Valido el xml procedemos a extraer el sello del Emisor,
                'el Sello que se ha generado a partir de la cadena orginal vista y la Cadena Original
                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' Version 3.3 and later name the seal attribute SelloCFD, earlier versions
                ' selloCFD; both are read from the timbre node.
                If version >= 33 Then
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<SelloCFD>" & FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "SelloCFD", "tfd:TimbreFiscalDigital") & "</SelloCFD>")
                Else
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<SelloCFD>" & FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "selloCFD", "tfd:TimbreFiscalDigital") & "</SelloCFD>")
                End If

                'Cuando el SAT indica que los comprobantes son validos, se valida contra la cadena original generada por la aplicacion
                'Para ello se usan las hojas de estilo de acuerdo a la dispocisiones del SAT
                If musarfirmaSat Then
                    ' The original string is escaped for embedding in the response. Ampersands are
                    ' replaced first so the entities made for < and > are not escaped again.
                    cadenaOriginal = FirmaSAT.Sat.MakePipeStringFromXml(mRutaArchivo).Replace("&", "&amp;")
                    cadenaOriginal = cadenaOriginal.Replace("<", "&lt;")
                    cadenaOriginal = cadenaOriginal.Replace(">", "&gt;")

                Else
                    ' Only ampersands are replaced here. The < and > replacements below cover both
                    ' paths and leave already escaped text unchanged, because entities contain
                    ' neither character.
                    cadenaOriginal = m_CadenaOriginal.Replace("&", "&amp;")
                End If

                ' An empty or whitespace-only original string records code 200 and inserts a
                ' placeholder element instead.
                If cadenaOriginal.Trim.Length > 0 Then
                    cadenaOriginal = cadenaOriginal.Replace("<", "&lt;")
                    cadenaOriginal = cadenaOriginal.Replace(">", "&gt;")
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<CadenaOriginal>" & cadenaOriginal & "</CadenaOriginal>")

                Else
                    indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                    XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<CadenaOriginal>Error al validar la Cadena Original </CadenaOriginal>")
                    ok = 200
                    okRef = "Error al validar la cadena original, " & okRef
                End If

                ' The same version split applies to the name of the date attribute.
                If version >= 33 Then
                    fechacomprobante = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Fecha", "Comprobante")
                Else
                    fechacomprobante = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "fecha", "Comprobante")

                End If

                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' Parse uses the current culture, and only the yyyy-MM-dd part of the timestamp is
                ' kept. An empty attribute gives an empty element.
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<FechaEmisionCFDI>" & If(fechacomprobante.Length > 0, System.DateTime.Parse(fechacomprobante).ToString("yyyy-MM-dd"), "") & "</FechaEmisionCFDI>")

                'extraer datos del certificado emisor

                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                DatosCertificadoEmisor(mRutaArchivo)
                ' indice was taken before these calls, which do not change XmlRespuesta, so it
                ' still points at the closing tag. If the sealing date lies outside the
                ' certificate validity, the function returns its okRef text instead of an element,
                ' and that text is inserted. Its exceptions come back as ArgumentException and end
                ' the run in the Catch below with code 300.
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, DatosCertificadoEmisor(mRutaArchivo))


                'fin del etxracto del certificado emisor

                'Cuando el SAT indica que los comprobantes son validos, se valida contra la cadena original del complemento TimbreFiscalDigital generada por la aplicacion
                'Para ello se usa la hoja de estilo que se ha establecido
                cadenaOriginalTfd = FirmaSAT.Tfd.MakePipeStringFromXml(mRutaArchivo)
                Dim rutadelCert As String
                ' Path of the PAC certificate named by the timbre's certificate number inside the
                ' certificates folder, or empty if it would resolve outside that folder. It is
                ' used for both the existence check and the signature check.
                rutadelCert = RutaCertificadoPac(mrutaCer, serieCertificado)
                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' The timbre original string is added before any PAC check, so it appears even
                ' when the PAC certificate is missing.
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<TFDCadenaOriginal>" & cadenaOriginalTfd & "</TFDCadenaOriginal>")
                ' The timbre seal is checked only for version 30 or above, and only when Main
                ' found no &#xD;, &#xA; or "o;" sequences. Otherwise no ValidacionSelloSAT element
                ' is produced.
                If ValidarTFD And Not TFDTieneCaracter Then
                    ' The certificate file must exist locally. A missing file gives an Invalido
                    ' result and a message naming the certificate number, without changing ok.
                    If IO.File.Exists(rutadelCert) Then
                        indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                        ' DatosCertificadoPac returns a CertificadoPac element. When the stamping
                        ' date is outside the certificate validity, or the file is missing, it
                        ' returns plain okRef text instead and sets ok to 201.
                        XmlRespuesta = XmlRespuesta.Insert(indice - 1, DatosCertificadoPac(mrutaCer, mRutaArchivo))
                        If (ValidarTFD) Then
                            ' Zero means the timbre seal matches the PAC certificate at
                            ' rutadelCert.
                            obtenerValidez = FirmaSAT.Tfd.VerifySignature(mRutaArchivo, rutadelCert)
                        Else
                            obtenerValidez = 1
                        End If

                        If obtenerValidez = 0 Then
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionSelloSAT>Valido</ValidacionSelloSAT>")
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            If version >= 33 Then
                                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<SelloSAT>" & FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "SelloSAT", "tfd:TimbreFiscalDigital") & "</SelloSAT>")
                            Else
                                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<SelloSAT>" & FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "selloSAT", "tfd:TimbreFiscalDigital") & "</SelloSAT>")
                            End If


                        Else
                            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionSelloSAT>Invalido</ValidacionSelloSAT>")
                            ok = CStr(obtenerValidez)
                            ' The library description is prepended with no separator.
                            okRef = FirmaSAT.General.ErrorLookup(ok) & okRef
                        End If
                    Else
                        indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                        XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<ValidacionSelloSAT>Invalido</ValidacionSelloSAT>")
                        indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                        XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<CertificadoPac>Los datos del Pac " & serieCertificado & " no estan disponibles</CertificadoPac>")
                        ' okRef is replaced here, which drops earlier messages, and ok keeps its
                        ' previous value.
                        okRef = "Los datos del Pac " & serieCertificado & " no estan disponibles, no se puede validar el sello. Favor de actualizar los datos "
                    End If
                End If
                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' Escaped copies of the RFCs go into the response; the variables are then changed
                ' separately for the status query.
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<RfcEmisor>" & ValidaCaracteres(rfcEmisor) & "</RfcEmisor><RfcReceptor>" & ValidaCaracteres(rfcReceptor) & "</RfcReceptor>")

                rfcEmisor = rfcEmisor.Replace("&", "&amp;")
                rfcReceptor = rfcReceptor.Replace("&", "&amp;")
                ' Builds the re/rr/tt/id expression for the consultation service from emitter RFC,
                ' receiver RFC, total and UUID. An RFC containing & is sent with &amp; in its
                ' place.
                cadenauuid = "?re=" & rfcEmisor & "&rr=" & rfcReceptor & "&tt=" & total & "&id=" & uuid
                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' An empty result means the service call failed, and ValidaUuid has already
                ' recorded code 5.
                estadoCfdi = ValidaUuid(cadenauuid)
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<EstadoCFDI>" & estadoCfdi & "</EstadoCFDI>")

                'Validar que la fecha del UUID se encuentre dentro de las 72 horas posteriores al timbrado

                fechatimbrado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital")

                ' A UUID the service does not find counts as an error only after 72 hours since
                ' stamping. Stamped 80 hours ago gives code 300; stamped 10 hours ago is not
                ' flagged.
                If estadoCfdi.Trim = "No Encontrado" AndAlso ((Date.Now - fechatimbrado).TotalHours > 72) Then
                    ok = 300
                    okRef = "UUID no Encontrado en el SAT con fecha de timb=rado de hace mas de 72 horas , " & okRef
                End If

                indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
                ' Appends the stamping date, total, currency and exchange rate.
                XmlRespuesta = XmlRespuesta.Insert(indice - 1, DatosComplementarios(mRutaArchivo))

            End If

        Catch ex As Exception
            ' Any exception from a step, including those rethrown by the helper functions, becomes
            ' code 300 with its message prepended. The response keeps the elements inserted so
            ' far.
            ok = 300
            okRef = ex.Message & ", " & okRef
        Finally
            ' Runs on success, on failure and when the checks were skipped, so the response always
            ' ends with the final Ok and OkRef values.
            indice = InStr(XmlRespuesta, "</ValidacionCFDI>")
            XmlRespuesta = XmlRespuesta.Insert(indice - 1, "<Ok>" & ok & "</Ok><OkRef>" & okRef & "</OkRef>")
        End Try
    End Sub

    ''' <summary>
    ''' Escapes the five XML special characters for element content. Ampersands go first so later
    ''' entities are not escaped twice: "A&amp;B&lt;C" becomes "A&amp;amp;B&amp;lt;C". A Nothing
    ''' argument throws.
    ''' </summary>
    Public Function ValidaCaracteres(ByVal cadena As String) As String
        cadena = cadena.Replace("&", "&amp;")
        cadena = cadena.Replace("<", "&lt;")
        cadena = cadena.Replace(">", "&gt;")
        cadena = cadena.Replace("""", "&quot;")
        cadena = cadena.Replace("'", "&apos;")
        Return cadena
    End Function

    ''' <summary>
    ''' Resets the shared response and status fields; called at the start of every Validar run.
    ''' </summary>
    Public Sub InicializaVariables()
        ok = ""
        okRef = ""
        XmlRespuesta = ""
        mRutaArchivo = ""
    End Sub

    ''' <summary>
    ''' Queries the SAT status service with the expression built in Validar and returns the Estado
    ''' text of the acknowledgement. Any failure, including a rejected server certificate, records
    ''' code 5 and returns an empty string, which Validar inserts as an empty EstadoCFDI.
    ''' </summary>
    Function ValidaUuid(ByVal cadenauuid As String) As String
        Try
            ' The callback is set on ServicePointManager for the whole process, so it governs
            ' every later HTTPS connection, not only this call.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf validarCertificado
            Dim servicioValidadorSAT As New wsSat.ConsultaCFDIService
            Dim acuse As wsSat.Acuse

            servicioValidadorSAT.Credentials = CredentialCache.DefaultCredentials
            acuse = servicioValidadorSAT.Consulta(cadenauuid)

            ValidaUuid = acuse.Estado
        Catch ex As Exception

            ok = 5
            okRef = ex.Message & okRef
            ValidaUuid = ""
        End Try
    End Function
    ' Funcion para que el CLR valide el Server Certificate del WS(SAT)
    Private Function validarCertificado(ByVal sender As Object, ByVal certificado As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal cadena As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslErrores As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts the server certificate only when the platform reported no SSL policy errors, so
        ' name mismatches and chain failures are refused.
        Return sslErrores = System.Net.Security.SslPolicyErrors.None
    End Function
    'extraer datos del certificado emisor
    Public Function DatosCertificadoEmisor(ByVal rutaArchivo As String) As String
        ' Reads the emitter certificate from the Comprobante node and returns a CertificadoEmisor
        ' element with the reported number, the decoded serial, the validity dates and the subject
        ' name. It also checks that the receipt date lies within the certificate validity; if not,
        ' ok becomes 201 and the message text is returned instead of XML. For versions below 30
        ' the attributes stay empty.
        Try
            'Se establece el protocolo de seguridad para la conexión
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim certificadoHex As String = ""
            Dim serieDecodificada As String = ""
            Dim certificadoBase64 As String = ""
            Dim version As String
            Dim noCertificado As String = ""
            Dim desde As String
            Dim hasta As String
            Dim Nombre As String
            Dim fechacomprobante As String = ""
            version = CStr(FirmaSAT.Sat.XmlReceiptVersion(rutaArchivo))
            If version >= 30 Then
                If version >= 30 And version <= 32 Then
                    certificadoBase64 = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "certificado", "Comprobante")
                    noCertificado = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "noCertificado", "Comprobante")
                    fechacomprobante = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "fecha", "Comprobante")
                Else
                    certificadoBase64 = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "Certificado", "Comprobante")
                    noCertificado = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "NoCertificado", "Comprobante")
                    fechacomprobante = FirmaSAT.Sat.GetXmlAttribute(rutaArchivo, "Fecha", "Comprobante")
                End If
            End If
            certificadoBase64 = Trim(certificadoBase64)

            ' The serial comes back as hexadecimal text. The loop turns each pair of hex digits
            ' into one character, so "3330" becomes "30". An odd number of digits makes Substring
            ' throw.
            certificadoHex = CryptoSysPKI.X509.QueryCert(certificadoBase64, "serialnumber")
            For i As Integer = 0 To certificadoHex.Length - 1 Step 2
                serieDecodificada += ChrW(CInt("&H" & certificadoHex.Substring(i, 2)))
            Next

            ' Without a reported certificate number, the function returns an error element and
            ' sets code 3.
            If noCertificado.Trim.Length > 0 Then

                desde = FirmaSAT.Sat.QueryCert(certificadoBase64, FirmaSAT.Query.NotBefore)
                hasta = FirmaSAT.Sat.QueryCert(certificadoBase64, FirmaSAT.Query.NotAfter)
                Nombre = CryptoSysPKI.X509.QueryCert(certificadoBase64, "subjectName")

                DatosCertificadoEmisor = "<CertificadoEmisor>" &
                                        "<CertificadoReportado>" & noCertificado & "</CertificadoReportado>" &
                                        "<CertificadoUsado>" & serieDecodificada & "</CertificadoUsado>" &
                                        "<ValidoDesde>" & desde & "</ValidoDesde>" &
                                        "<ValidoHasta>" & hasta & "</ValidoHasta>" &
                                        "<NombreEmisor>" & ValidaCaracteres(Nombre) & "</NombreEmisor>" &
                                        "</CertificadoEmisor>"
                Dim fechacfdi As Date

                ' A missing receipt date throws here and is rethrown as ArgumentException with
                ' code 7.
                fechacfdi = Date.Parse(fechacomprobante)
                Dim fechaDesde As Date
                Dim fechahasta As Date
                If desde <> "" Then
                    fechaDesde = Date.Parse(desde)
                End If
                If hasta <> "" Then
                    fechahasta = Date.Parse(hasta)
                End If
                ' If either validity bound is empty, the range check is skipped and that date
                ' stays at Date.MinValue. Otherwise a receipt date before NotBefore or after
                ' NotAfter sets code 201.
                If Not ((fechacfdi >= fechaDesde) And (fechacfdi <= fechahasta)) And (desde <> "" And hasta <> "") Then
                    ok = 201
                    okRef = "La fecha de sellado no se encuentra dentro de la vigencia del certificado del Emisor "
                    Return okRef

                Else
                    Return DatosCertificadoEmisor
                End If

            Else
                DatosCertificadoEmisor = "<CertificadoEmisor>Error al extraer datos del Certificado Emisor </CertificadoEmisor>"
                ok = 3
                okRef = "Error al extraer el certificado, " & okRef
                Return DatosCertificadoEmisor
            End If
        Catch ex As Exception
            ok = 7
            okRef = ex.Message & ", " & okRef
            ' ok is set to 7 here, but Validar's Catch replaces it with 300; the message stays in
            ' okRef.
            Throw New ArgumentException(okRef)
        End Try
    End Function

    ''' <summary>
    ''' Loads the PAC certificate named by the timbre's certificate number from the certificates
    ''' folder and returns a CertificadoPac element with number, RFC, validity and organization. It
    ''' also checks the stamping date against the certificate validity. If the date is outside it,
    ''' or the file is missing, ok becomes 201 and the message text is returned in place of the
    ''' element.
    ''' </summary>
    Public Function DatosCertificadoPac(ByVal rutaCertificados As String, ByVal mRutaArchivo As String) As String

        Try
            'Se establece el protocolo de seguridad para la conexión
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim rutaacertificado As String
            Dim serieCertificado As String
            Dim nombre As String
            Dim desde As String
            Dim organizacion As String
            ' Held as Object, so the version comparisons below are resolved at run time.
            Dim version As Object = FirmaSAT.Sat.XmlReceiptVersion(mRutaArchivo)
            If version >= 30 Then
                If version >= 30 And version <= 32 Then
                    serieCertificado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "noCertificadoSAT", "tfd:TimbreFiscalDigital")
                Else
                    serieCertificado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "NoCertificadoSAT", "tfd:TimbreFiscalDigital")
                End If
            End If
            'Se obtienen los datos del certificado desde la serie, se obtiene la ruta del archivo donde se encuentra dicho archivo. 
            rutaacertificado = RutaCertificadoPac(rutaCertificados, serieCertificado)

            desde = FirmaSAT.Sat.QueryCert(rutaacertificado, FirmaSAT.Query.NotBefore)
            ' Stored in the module field and reused for the range check below.
            fechaHastaPac = FirmaSAT.Sat.QueryCert(rutaacertificado, FirmaSAT.Query.NotAfter)
            organizacion = FirmaSAT.Sat.QueryCert(rutaacertificado, FirmaSAT.Query.OrganizationName)
            nombre = FirmaSAT.Sat.QueryCert(rutaacertificado, FirmaSAT.Query.Rfc)

            Dim fechaTimbrado As Date

            ' The attribute text is converted implicitly; an empty value throws and is rethrown
            ' with code 201.
            fechaTimbrado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital")
            If IO.File.Exists(rutaacertificado) Then
                DatosCertificadoPac = "<CertificadoPac>" &
                             "<CertificadoReportado>" & serieCertificado & "</CertificadoReportado>" &
                             "<CertificadoUsado>" & nombre & "</CertificadoUsado>" &
                             "  <ValidoDesde>" & desde & "</ValidoDesde>" &
                             " <ValidoHasta>" & fechaHastaPac & "</ValidoHasta>" &
                             "<PacCertificador>" & organizacion & "</PacCertificador>" &
                                        "</CertificadoPac>"
                Dim fechaPac As Date
                Dim infPac As Date
                Dim supPac As Date

                ' fechaTimbrado is already a Date; it is turned into text and parsed back in the
                ' current culture.
                fechaPac = Date.Parse(fechaTimbrado)
                infPac = Date.Parse(desde)
                supPac = Date.Parse(fechaHastaPac)

                If Not ((fechaPac >= infPac) And (fechaPac <= supPac)) Then
                    ok = 201
                    okRef = "La fecha de timbrado no se encuentra dentro de la vigencia del certificado del Pac "
                    Return okRef

                Else
                    Return DatosCertificadoPac
                End If

            Else
                ok = 201
                ' ErrorLookup receives code 201, and the library's description is prepended to
                ' okRef.
                okRef = FirmaSAT.General.ErrorLookup(ok) & ", " & okRef
                Return okRef

            End If
        Catch ex As Exception
            ok = 201
            okRef = ex.Message & ", " & okRef
            ' Validar's Catch turns this into code 300.
            Throw New ArgumentException(okRef)
        End Try

    End Function

    ''' <summary>
    ''' Returns the full path of "&lt;serie&gt;.cer" inside rutaCertificados, or an empty string
    ''' when the combined path resolves outside that folder. With folder C:\App\CertificadosPAC and
    ''' serie "123" the result is C:\App\CertificadosPAC\123.cer. A serie of "..\x" resolves to
    ''' C:\App\x.cer, fails the prefix test and gives "".
    ''' </summary>
    Private Function RutaCertificadoPac(ByVal rutaCertificados As String, ByVal serie As String) As String
        ' The trailing separator is set to exactly one, so the prefix test cannot match a sibling
        ' folder whose name only begins with the same text.
        Dim rutaBase As String = IO.Path.GetFullPath(rutaCertificados).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim ruta As String = IO.Path.GetFullPath(rutaCertificados & "\" & serie & ".cer")
        ' The comparison ignores case, as Windows paths do.
        If Not ruta.StartsWith(rutaBase, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        Return ruta
    End Function

    ''' <summary>
    ''' Returns the stamping date, total, currency and exchange rate as sibling elements, with no
    ''' wrapper, for insertion into the response. Errors set code 6 and are rethrown.
    ''' </summary>
    Public Function DatosComplementarios(ByVal mRutaArchivo As String) As String

        Try
            'Se establece el protocolo de seguridad para la conexión
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim version As String = FirmaSAT.Sat.XmlReceiptVersion(mRutaArchivo)
            Dim total As String
            Dim fechatimbrado As String
            Dim moneda As String
            Dim tipocambio As String
            ' Only Total changes case by version here; Moneda and TipoCambio are read with
            ' capitalized names for every version.
            If version >= 33 Then
                total = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Total", "Comprobante")
            Else
                total = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "total", "Comprobante")
            End If
            fechatimbrado = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "FechaTimbrado", "tfd:TimbreFiscalDigital")
            moneda = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "Moneda", "Comprobante")
            tipocambio = FirmaSAT.Sat.GetXmlAttribute(mRutaArchivo, "TipoCambio", "Comprobante")

            Dim salida As String
            salida = "<FechaTimbrado>" & If(fechatimbrado.Length > 0, System.DateTime.Parse(fechatimbrado).ToString("yyyy-MM-dd"), "") & "</FechaTimbrado>" &
            "<Total>" & total & "</Total>" &
            "<Moneda>" & moneda & "</Moneda>" &
            "<TipoCambio>" & tipocambio & "</TipoCambio>"
            ' Any "!NO MATCH!" text in the assembled elements is removed, which leaves those
            ' elements empty.
            salida = Replace(salida, "!NO MATCH!", "")
            Return (salida)

        Catch ex As Exception
            ok = 6
            okRef = ex.Message & ", " & okRef
            Throw New ArgumentException(okRef)
        End Try


    End Function

    ''' <summary>
    ''' Writes the response to fileName as UTF-8 with a byte order mark, replacing any existing
    ''' file. Failures do not propagate: they set code 100 and prepend the message, after Main has
    ''' already built the response text.
    ''' </summary>
    Public Sub ConstruirArchivoTexto(ByVal fileName As String,
            ByVal data As String)

        Try
            ' Create the file.
            Dim fs As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Dim sw As New System.IO.StreamWriter(fs, System.Text.Encoding.UTF8)
            ' Add some information to the file.
            sw.Write(data)
            sw.Close()
            ' Close the file
            fs.Close()
        Catch ex As Exception
            ok = 100
            okRef = ex.Message & ", " & okRef
        End Try
    End Sub

    ' Llamada a OpenSSL para validar sello 

    Private Function ValidaSello(ByVal rutaXml As String) As Byte
        ' Verifies the emitter seal by running openssl.exe from the executable folder. It decodes
        ' the Base64 seal to binary, builds the original string with the stylesheet for the
        ' version, wraps the embedded certificate as PEM, extracts its public key and runs a
        ' digest check. Temporary files use fixed names in the executable folder, so only one run
        ' at a time per installation. Returns 0 on "Verified OK", otherwise 1, and leaves the
        ' original string in m_CadenaOriginal.
        Dim strExe As String, strArg As String
        Dim certiBase64 As String
        Dim sello As String
        Dim rutaApp As String = Application.StartupPath
        Dim rutaArchivoSello As String
        Dim rutaArchivoSelloBin As String
        Dim rutaXslt As String
        rutaXslt = Application.StartupPath & "\xslt"
        Dim xml As String
        ' The cleaned text is used only for the retentions test below; the stylesheet and the
        ' attribute reads work on the file itself.
        xml = System.IO.File.ReadAllText(rutaXml)
        xml = Replace(xml, "&#xD;", "")
        xml = Replace(xml, "&#xA;", "")
        'Se establece el protocolo de seguridad para la conexión
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim retenciones As Long
        Dim version As String
        retenciones = xml.IndexOf("retenciones:Retenciones")
        ' Retentions use their own stylesheet and lowercase attribute names; version stays unset
        ' on this path.
        If retenciones > 0 Then
            rutaXslt = Application.StartupPath & "\XSLT\retenciones.xslt"
            certiBase64 = FirmaSAT.Sat.GetXmlAttribute(rutaXml, "certificado", "Comprobante")
            sello = FirmaSAT.Sat.GetXmlAttribute(rutaXml, "sello", "Comprobante")
        Else
            version = CStr(FirmaSAT.Sat.XmlReceiptVersion(rutaXml))
            ' Version 40 and above use the 4.0 stylesheet, 33 to 39 the 3.3 one, and 30 to 32 the
            ' 3.2 one. Below 30, rutaXslt stays at the folder path.
            If version >= 40 Then
                rutaXslt = Application.StartupPath & "\XSLT\cadenaoriginal_4_0.xslt"
            ElseIf version >= 30 Then
                If version >= 30 And version <= 32 Then
                    rutaXslt = Application.StartupPath & "\XSLT\cadenaoriginal_3_2.xslt"
                Else
                    rutaXslt = Application.StartupPath & "\XSLT\cadenaoriginal_3_3.xslt"
                End If
            End If
            certiBase64 = FirmaSAT.Sat.GetXmlAttribute(rutaXml, If(version >= 33, "Certificado", "certificado"), "Comprobante")
            sello = FirmaSAT.Sat.GetXmlAttribute(rutaXml, If(version >= 33, "Sello", "sello"), "Comprobante")
        End If

        Dim selloFormateado As String
        selloFormateado = ""
        rutaArchivoSello = rutaApp & "\sello.txt"
        rutaArchivoSelloBin = rutaApp & "\sellobin.txt"
        ' Wraps the seal at 76 characters per line for openssl's base64 decoder. A 344-character
        ' seal gives four lines of 76 and one of 40. Mid from position 77 returns the rest of the
        ' string, and an empty rest ends the loop.
        While sello.Length > 0
            selloFormateado = selloFormateado & Mid(sello, 1, 76) & vbCrLf
            sello = Mid(sello, 77)
        End While


        ConstruirArchivoTextoSinBom(rutaArchivoSello, selloFormateado)

        'Decodificação do Sello
        strExe = Application.StartupPath & "\openssl.exe"
        ' Decodes sello.txt into the binary signature file sellobin.txt; the output of this call
        ' is not checked.
        strArg = "enc -base64 -d -in """ & rutaArchivoSello & """ -out """ & rutaArchivoSelloBin & """"
        Ejecutar(strExe, strArg)


        'Obtención de Cadena Original

        Dim libreriaSellos As SelloCFDI.SelloCFDI = New SelloCFDI.SelloCFDI()
        Dim cadenaResult As String
        ' The SelloCFDI library applies the stylesheet to the file. The result is kept in the
        ' shared field for Validar and in cadenaoriginal.txt for openssl.
        cadenaResult = libreriaSellos.ObtenerCadenaOriginal(rutaXml, rutaXslt)
        m_CadenaOriginal = cadenaResult
        Dim rutaArchivoCadena As String
        rutaArchivoCadena = rutaApp & "\cadenaoriginal.txt"
        ' Written without a byte order mark so the digest covers exactly the bytes of the original
        ' string.
        ConstruirArchivoTextoSinBom(rutaArchivoCadena, cadenaResult)

        'Construcción del certificado en archivo

        Dim certiFormateado As String
        certiFormateado = ""
        Dim rutaArchivoCerti As String
        Dim rutaArchivoLlave As String
        rutaArchivoCerti = rutaApp & "\certificado.txt"
        rutaArchivoLlave = rutaApp & "\certificado2.txt"
        ' PEM needs the Base64 body in 64-character lines between the BEGIN and END markers.
        certiFormateado = "-----BEGIN CERTIFICATE-----" & vbCrLf
        While certiBase64.Length > 0
            certiFormateado = certiFormateado & Mid(certiBase64, 1, 64) & vbCrLf
            certiBase64 = Mid(certiBase64, 65)
        End While
        certiFormateado = certiFormateado & "-----END CERTIFICATE-----"
        Dim publicKey As String
        'Se cra el texto del certificado en utf8
        ConstruirArchivoTextoSinBom(rutaArchivoCerti, certiFormateado)
        strArg = "x509 -in """ & rutaArchivoCerti & """ -pubkey -noout"

        'Obtenemos la llave pública del certificado
        publicKey = Ejecutar(strExe, strArg)

        ' The key file holds the public key block followed by the certificate; openssl's -verify
        ' reads the key from it.
        ConstruirArchivoTextoSinBom(rutaArchivoLlave, publicKey & certiFormateado)
        ' If any input file is missing, the code pauses once for two seconds and does not check
        ' the files again.
        If Not (My.Computer.FileSystem.FileExists(rutaArchivoLlave) AndAlso My.Computer.FileSystem.FileExists(rutaArchivoSelloBin)) OrElse Not My.Computer.FileSystem.FileExists(rutaArchivoCadena) Then
            Threading.Thread.Sleep(2000)
        End If
        ' Versions 30 to 32 are verified with SHA-1; every other version uses SHA-256.
        If version >= 30 And version <= 32 Then
            strArg = "dgst -sha1 -verify """ & rutaArchivoLlave & """ -signature """ & rutaArchivoSelloBin & """ """ & rutaArchivoCadena & """"
        Else
            strArg = "dgst -sha256 -verify """ & rutaArchivoLlave & """ -signature """ & rutaArchivoSelloBin & """ """ & rutaArchivoCadena & """"

        End If

        Dim resAprobacion As String
        'Validamos el sello con la llave pública
        resAprobacion = Ejecutar(strExe, strArg)
        ' openssl prints "Verified OK" on a match. Any other output counts as failure, including
        ' empty output when openssl writes only to standard error.
        If resAprobacion.Contains("Verified OK") Then
            ValidaSello = 0
        Else
            ValidaSello = 1
        End If

    End Function

    ''' <summary>
    ''' Writes data as UTF-8 without a byte order mark, replacing the file. Used for openssl inputs
    ''' and for rewriting the input XML; exceptions are rethrown to the caller.
    ''' </summary>
    Public Sub ConstruirArchivoTextoSinBom(ByVal fileName As String,
            ByVal data As String)
        Try
            Dim utf8WithoutBom As New System.Text.UTF8Encoding(False)
            ' Create the file.
            Dim fs As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            Dim sw As New System.IO.StreamWriter(fs, utf8WithoutBom)
            ' Add some information to the file.
            sw.Write(data)
            sw.Close()
            ' Close the file
            fs.Close()
        Catch Ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Same as the writer above but with a byte order mark. Exceptions are caught and discarded, so
    ''' the caller gets no sign of failure.
    ''' </summary>
    Public Sub ConstruirArchivoTextoUTF8(ByVal fileName As String,
           ByVal data As String)
        Try
            Dim utf8WithBom As New System.Text.UTF8Encoding(True)
            ' Create the file.
            Dim fs As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Dim sw As New System.IO.StreamWriter(fs, utf8WithBom)
            ' Add some information to the file.
            sw.Write(data)
            sw.Close()
            ' Close the file
            fs.Close()
        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs a program with no window and returns its standard output. The output is read to the end
    ''' before WaitForExit so a full output buffer cannot stall the child. Standard error is not
    ''' redirected, so its text is not returned. Start failures are rethrown.
    ''' </summary>
    Private Function Ejecutar(ByVal strExe As String, ByVal strArgumentos As String) As String
        Dim pInfo As New System.Diagnostics.ProcessStartInfo(strExe, strArgumentos)
        Dim sSalida As String = ""

        pInfo.UseShellExecute = False
        pInfo.ErrorDialog = False
        pInfo.CreateNoWindow = True
        pInfo.RedirectStandardOutput = True

        Try
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.Start(pInfo)
            Dim myOutput As System.IO.StreamReader = proc.StandardOutput
            sSalida = myOutput.ReadToEnd()
            myOutput.Close()
            proc.WaitForExit()
            proc.Close()
            Ejecutar = sSalida
        Catch ex As Exception
            Throw

        End Try
    End Function

    '----------------------------------------------------------------------------------
    '	validaEstructura()
    '----------------------------------------------------------------------------------
    '// Objet:      Function to validate an XML file against the XSD schema files
    '// Parameters: rutaXml = XML file to validate (type: string)
    '// Returns:    true if validation succeeded
    '//             false if validation failed
    '----------------------------------------------------------------------------------
    Private Function validaEstructura(ByVal rutaXml As String) As Boolean
        'Se establece el protocolo de seguridad para la conexión
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Validates the document against local XSD files. It edits a copy of the text: removes
        ' encoded line breaks, cuts out any Addenda block, and rewrites the schema location
        ' attributes so every known namespace points into the XSLT folder. The file on disk is
        ' untouched, and the result comes from m_Success, which ValidationCallBack clears.
        Dim stringreceipt As String
        Dim posicion As Integer
        Dim posicionFinal As Integer
        Dim longitud As Integer
        Dim cadena As String
        Dim index As Integer
        Dim fin As Integer
        Dim cadena2 As String
        Dim rutaxsd As String
        rutaxsd = Application.StartupPath & "\XSLT"
        stringreceipt = System.IO.File.ReadAllText(rutaXml)
        stringreceipt = Replace(stringreceipt, "&#xD;", "")
        stringreceipt = Replace(stringreceipt, "&#xA;", "")
        Dim archivoxsd As String
        Dim archxsdtfd As String
        Dim archivodonat As String
        Dim archivovehiculos As String
        Dim version As String
        ' The version picks the main and timbre schema files; below 30, both names stay unset.
        version = FirmaSAT.Sat.XmlReceiptVersion(rutaXml)
        If version >= 40 Then

            ' Trailing spaces in these names separate each path from the next namespace in the
            ' location list built below.
            archivoxsd = "\cfdv40.xsd "
            archxsdtfd = "\TimbreFiscalDigitalv11.xsd"
        Else
            If version >= 30 Then
                If version >= 30 And version <= 32 Then
                    archivoxsd = "\cfdv32.xsd "
                    archxsdtfd = "\TimbreFiscalDigital.xsd"
                Else
                    archivoxsd = "\cfdv33.xsd "
                    archxsdtfd = "\TimbreFiscalDigitalv11.xsd"
                End If
            End If
        End If

        ' The older donation and vehicle-sale schemas are used only when the document text
        ' contains those exact file names; otherwise the newer versions are used.
        If stringreceipt.IndexOf("\donat.xsd ") >= 0 Then
            archivodonat = "\donat.xsd "
        Else
            archivodonat = "\donat11.xsd "
        End If

        If stringreceipt.IndexOf("\ventavehiculos.xsd ") >= 0 Then
            archivovehiculos = "\ventavehiculos.xsd "
        Else
            archivovehiculos = "\ventavehiculos11.xsd "
        End If

        ' Removes everything from the opening Addenda tag through its closing tag, which is 15
        ' characters long. With the opening tag at 1000 and the closing tag at 1500, 1500 + 15 -
        ' 1000 = 515 characters are removed. The lowercase spelling is tried only when the
        ' capitalized opening tag is absent.
        posicion = stringreceipt.IndexOf("<cfdi:Addenda")
        posicionFinal = stringreceipt.IndexOf("</cfdi:Addenda>")
        If posicion > 0 Then
            stringreceipt = stringreceipt.Remove(posicion, (posicionFinal + 15) - posicion)
        End If
        If posicion < 0 Then
            posicion = stringreceipt.IndexOf("<cfdi:addenda")
            posicionFinal = stringreceipt.IndexOf("</cfdi:addenda>")
            If posicion > 0 Then
                stringreceipt = stringreceipt.Remove(posicion, (posicionFinal + 15) - posicion)
            End If
        End If
        ' Drops a leftover capitalized closing tag if one remains after the removal.
        posicion = stringreceipt.IndexOf("</cfdi:Addenda>")
        If posicion > 0 Then
            stringreceipt = stringreceipt.Remove(posicion, 15)
        End If

        Dim schemaL As String
        ' One location list covers every supported namespace, with paths under the XSLT folder.
        ' Both the cfd/3 and cfd/4 namespaces point to the schema chosen for the version.
        schemaL = "xmlns:schemaLocation=""http://www.sat.gob.mx/ecc " & rutaxsd & "/ecc.xsd http://www.sat.gob.mx/psgecfd " & rutaxsd &
            "\psgecfd.xsd http://www.sat.gob.mx/divisas " & rutaxsd & "\divisas.xsd http://www.sat.gob.mx/detallista " & rutaxsd &
            "\detallista.xsd http://www.sat.gob.mx/ecb " & rutaxsd & "\ecb.xsd http://www.sat.gob.mx/implocal " & rutaxsd &
            "\implocal.xsd http://www.sat.gob.mx/terceros " & rutaxsd & "\terceros11.xsd http://www.sat.gob.mx/iedu " & rutaxsd &
            "\iedu.xsd http://www.sat.gob.mx/pfic " & rutaxsd & "\pfic.xsd http://www.sat.gob.mx/TuristaPasajeroExtranjero " & rutaxsd &
            "\TuristaPasajeroExtranjero.xsd http://www.sat.gob.mx/leyendasFiscales " & rutaxsd &
            "\leyendasFisc.xsd http://www.sat.gob.mx/spei " & rutaxsd & "\spei.xsd http://www.sat.gob.mx/nomina " &
            rutaxsd & "\nomina11.xsd http://www.sat.gob.mx/nomina12 " & rutaxsd & "\nomina12.xsd http://www.sat.gob.mx/registrofiscal " & rutaxsd &
            "\cfdiregistrofiscal.xsd http://www.sat.gob.mx/pagoenespecie " & rutaxsd & "\pagoenespecie.xsd http://www.sat.gob.mx/consumodecombustibles " & rutaxsd &
            "\consumodecombustibles.xsd http://www.sat.gob.mx/valesdedespensa " & rutaxsd & "\valesdedespensa.xsd http://www.sat.gob.mx/aerolineas " & rutaxsd &
            "\aerolineas.xsd http://www.sat.gob.mx/notariospublicos " & rutaxsd & "\notariospublicos.xsd http://www.sat.gob.mx/vehiculousado " &
            rutaxsd & "\vehiculousado.xsd http://www.sat.gob.mx/servicioparcialconstruccion " & rutaxsd & "\servicioparcialconstruccion.xsd http://www.sat.gob.mx/certificadodestruccion " &
            rutaxsd & "\certificadodedestruccion.xsd http://www.sat.gob.mx/renovacionysustitucionvehiculos " & rutaxsd &
            "\renovacionysustitucionvehiculos.xsd http://www.sat.gob.mx/arteantiguedades " & rutaxsd & "\obrasarteantiguedades.xsd http://www.sat.gob.mx/acreditamiento " & rutaxsd &
            "\AcreditamientoIEPS10.xsd http://www.sat.gob.mx/ComercioExterior " & rutaxsd & "\ComercioExterior10.xsd http://www.sat.gob.mx/ComercioExterior11 " & rutaxsd &
            "\ComercioExterior11.xsd http://www.sat.gob.mx/EstadoDeCuentaCombustible " & rutaxsd & "\ecc11.xsd http://www.sat.gob.mx/EstadoDeCuentaCombustible12 " & rutaxsd & "\ecc12.xsd http://www.sat.gob.mx/Pagos " &
            rutaxsd & "\Pagos10.xsd http://www.sat.gob.mx/Pagos20 " & rutaxsd & "\Pagos20.xsd http://www.sat.gob.mx/CartaPorte20 " & rutaxsd & "\CartaPorte20.xsd http://www.sat.gob.mx/cfd/3 " & rutaxsd & archivoxsd & "http://www.sat.gob.mx/cfd/4 " & rutaxsd & archivoxsd & "http://www.sat.gob.mx/donat " & rutaxsd & archivodonat & "http://www.sat.gob.mx/donat " & rutaxsd &
            archivodonat & "http://www.sat.gob.mx/ine " & rutaxsd & "\INE11.xsd http://www.sat.gob.mx/ventavehiculos " & rutaxsd & archivovehiculos &
            "http://www.sat.gob.mx/TimbreFiscalDigital " & rutaxsd & archxsdtfd & """"
        cadena = "xmlns:schemaLocation="""
        longitud = cadena.Length()
        index = stringreceipt.IndexOf(cadena)
        ' An existing attribute is replaced from its start through the closing quote of its value.
        ' Without one, the list is inserted before the first ">" after the first "Comprobante".
        If index > 0 Then
            ' The search starts past cadena, so IndexOf finds the quote that ends the value, and
            ' +1 includes that quote in the removed range.
            fin = stringreceipt.IndexOf("""", index + longitud) + 1
            stringreceipt = stringreceipt.Remove(index, fin - index)
            stringreceipt = stringreceipt.Insert(index, schemaL)
        Else
            index = stringreceipt.IndexOf("Comprobante")
            fin = stringreceipt.IndexOf(">", index)
            stringreceipt = stringreceipt.Insert(fin, " " & schemaL)

        End If


        'ubicar la ruta del schema locater para el TFD
        cadena2 = "xsi:schemaLocation=""http://www.sat.gob.mx/TimbreFiscalDigital " & rutaxsd & archxsdtfd & """"
        ' The same replace-or-insert step for the timbre's own schema location, so it also points
        ' to the local timbre schema.
        index = stringreceipt.IndexOf("xsi:schemaLocation=""http://www.sat.gob.mx/TimbreFiscalDigital")
        If index > 0 Then
            ' "xsi:schemaLocation=" plus its opening quote is 20 characters, so the search starts
            ' just inside the value and the next quote found ends it.
            fin = stringreceipt.IndexOf("""", index + 20) + 1
            stringreceipt = stringreceipt.Remove(index, fin - index)
            stringreceipt = stringreceipt.Insert(index, cadena2)
        Else
            index = stringreceipt.IndexOf("Comprobante")
            fin = stringreceipt.IndexOf(">", index)
            stringreceipt = stringreceipt.Insert(fin, " " & cadena2)

        End If


        'convertir el strign a memory stream

        Dim byteArray() As Byte = New System.Text.UTF8Encoding().GetBytes(stringreceipt)
        ' The edited text is encoded as UTF-8 and validated from memory.
        Dim strStreamFromString As System.IO.MemoryStream = New System.IO.MemoryStream(byteArray)

        Dim rd As System.Xml.XmlTextReader

        'si hay mas de un  schema, agregarlo al argumento del objeto
        rd = New System.Xml.XmlTextReader(strStreamFromString)

        Dim validatingReader As System.Xml.XmlValidatingReader
        validatingReader = New System.Xml.XmlValidatingReader(rd)
        ' DTDs are refused, so a document with a DOCTYPE makes reading throw. The setting is made
        ' before the first Read so it applies.
        rd.DtdProcessing = System.Xml.DtdProcessing.Prohibit

        ' With a handler attached, schema problems go to ValidationCallBack instead of being
        ' thrown. Malformed XML still throws and ends in Validar's Catch.
        AddHandler validatingReader.ValidationEventHandler, AddressOf ValidationCallBack

        ' Reset before reading because the flag is shared across calls and a retry may run this
        ' again.
        m_Success = True
        ' Reading to the end is what makes every node get validated.
        While validatingReader.Read()
            ' Do NOT implement anything in this loop !
            ' All validation will fire this event:
            ' ValidationCallBack.
        End While

        ' Close the XmlValidatingReader.
        validatingReader.Close()

        Return m_Success
    End Function

    '----------------------------------------------------------------------------------
    '	ValidationCallBack()
    '----------------------------------------------------------------------------------
    '// Object:     Delegate to handle the ValidationEventHandler event of the 
    '//             XmlValidatingReader
    '// Parameters: sender = Standard event sender parameter. Unused
    '//             args   = ValidationEventArgs instance, event arguments
    '// Notes:      Set the m_Success flag to false,
    '//             this way the XSD validator knows that the validation has failed
    '----------------------------------------------------------------------------------
    Private Sub ValidationCallBack(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' Runs for warnings as well as errors, since Severity is not checked. Each call overwrites
        ' okRef, so only the last message remains.
        m_Success = False
        ok = 10
        okRef = "Error de validación: " + args.Message
    End Sub

    Public Function LeerLlave() As Boolean
        Return True
    End Function

End Module
End Namespace

' Stand-in for the vendor's FirmaSAT library (no registry serves it): only the members that
' ValidadorCFDI.vb calls, doing the real work with System.Xml and System.Security.Cryptography.
Namespace FirmaSAT
    Public Enum XmlOption
        [Default] = 0
    End Enum

    Public Enum Query
        NotBefore
        NotAfter
        OrganizationName
        Rfc
    End Enum

    Public Class Sat
        Private Const NsXsi As String = "http://www.w3.org/2001/XMLSchema-instance"
        Friend Const NsTfd As String = "http://www.sat.gob.mx/TimbreFiscalDigital"

        Friend Shared Function Cargar(ByVal rutaXml As String) As XmlDocument
            Dim doc As New XmlDocument()
            Using archivo As IO.Stream = IO.File.OpenRead(rutaXml)
                doc.Load(archivo)
            End Using
            Return doc
        End Function

        Public Shared Function XmlReceiptVersion(ByVal rutaXml As String) As Integer
            Dim raiz As XmlElement = Cargar(rutaXml).DocumentElement
            Dim version As String = If(raiz.HasAttribute("Version"), raiz.GetAttribute("Version"), raiz.GetAttribute("version"))
            If version = "" Then Return 0
            Return CInt(Decimal.Parse(version, Globalization.CultureInfo.InvariantCulture) * 10)
        End Function

        Public Shared Function GetXmlAttribute(ByVal rutaXml As String, ByVal atributo As String, ByVal elemento As String) As String
            For Each nodo As XmlElement In Cargar(rutaXml).GetElementsByTagName("*")
                If nodo.Name = elemento OrElse nodo.LocalName = elemento Then
                    For Each attr As XmlAttribute In nodo.Attributes
                        If String.Equals(attr.Name, atributo, StringComparison.OrdinalIgnoreCase) Then Return attr.Value
                    Next
                    Exit For
                End If
            Next
            Return "!NO MATCH!"
        End Function

        ''' <summary>
        ''' opcion is ignored, and only the root element, its version and the Emisor, Receptor and
        ''' Concepto nodes are checked, whereas the library validates the whole document against the
        ''' SAT specification.
        ''' </summary>
        Public Shared Function ValidateXml(ByVal rutaXml As String, ByVal opcion As XmlOption) As Integer
            Dim doc As XmlDocument
            Try
                doc = Cargar(rutaXml)
            Catch ex As XmlException
                Return 11
            End Try
            Dim raiz As XmlElement = doc.DocumentElement
            Dim ns As String = raiz.NamespaceURI
            If raiz.LocalName <> "Comprobante" OrElse (ns <> "http://www.sat.gob.mx/cfd/3" AndAlso ns <> "http://www.sat.gob.mx/cfd/4") Then Return 12
            If XmlReceiptVersion(rutaXml) = 0 Then Return 13
            Dim nsm As New XmlNamespaceManager(doc.NameTable)
            nsm.AddNamespace("c", ns)
            If raiz.SelectSingleNode("c:Emisor", nsm) Is Nothing Then Return 14
            If raiz.SelectSingleNode("c:Receptor", nsm) Is Nothing Then Return 15
            If raiz.SelectSingleNode("c:Conceptos/c:Concepto", nsm) Is Nothing Then Return 16
            Return 0
        End Function

        ' || + the attribute values in document order, joined by |, + ||
        Friend Shared Function Cadena(ByVal nodos As IEnumerable(Of XmlElement), ByVal excluidos As String()) As String
            Dim valores As New List(Of String)
            For Each nodo As XmlElement In nodos
                For Each attr As XmlAttribute In nodo.Attributes
                    If attr.NamespaceURI = "http://www.w3.org/2000/xmlns/" OrElse attr.NamespaceURI = NsXsi OrElse
                       excluidos.Contains(attr.LocalName.ToLowerInvariant()) Then Continue For
                    valores.Add(String.Join(" ", attr.Value.Split(New Char() {" "c, CChar(vbTab), CChar(vbCr), CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)))
                Next
            Next
            Return "||" & String.Join("|", valores) & "||"
        End Function

        ''' <summary>
        ''' Values go in document order, leaving out only Sello, Certificado, namespace and xsi
        ''' attributes and the Addenda and timbre subtrees, whereas the library follows the SAT
        ''' rules for the cadena original, which fix their own field order and selection.
        ''' </summary>
        Public Shared Function MakePipeStringFromXml(ByVal rutaXml As String) As String
            Dim nodos As New List(Of XmlElement)
            Recorrer(Cargar(rutaXml).DocumentElement, nodos)
            Return Cadena(nodos, {"sello", "certificado"})
        End Function

        Private Shared Sub Recorrer(ByVal nodo As XmlElement, ByVal nodos As List(Of XmlElement))
            If nodo.LocalName = "Addenda" OrElse (nodo.LocalName = "TimbreFiscalDigital" AndAlso nodo.NamespaceURI = NsTfd) Then Return
            nodos.Add(nodo)
            For Each hijo As XmlNode In nodo.ChildNodes
                If TypeOf hijo Is XmlElement Then Recorrer(hijo, nodos)
            Next
        End Sub

        ''' <summary>
        ''' rutaCertificado is ignored: the key always comes from the embedded Certificado
        ''' attribute, whereas the library verifies with the given certificate file when one is
        ''' passed.
        ''' </summary>
        Public Shared Function VerifySignature(ByVal rutaXml As String, ByVal rutaCertificado As String) As Integer
            Dim sello As String = GetXmlAttribute(rutaXml, "Sello", "Comprobante")
            Dim certificado As String = GetXmlAttribute(rutaXml, "Certificado", "Comprobante")
            If sello = "!NO MATCH!" OrElse certificado = "!NO MATCH!" Then Return 21
            Dim hash As String = If(XmlReceiptVersion(rutaXml) <= 32, "SHA1", "SHA256")
            Return Verificar(Convert.FromBase64String(certificado), MakePipeStringFromXml(rutaXml), sello, hash, 22)
        End Function

        Friend Shared Function Verificar(ByVal certificado As Byte(), ByVal cadena As String, ByVal sello As String, ByVal hash As String, ByVal codigoError As Integer) As Integer
            Dim llave As RSACryptoServiceProvider = New X509Certificate2(certificado).PublicKey.Key
            If llave.VerifyData(Text.Encoding.UTF8.GetBytes(cadena), hash, Convert.FromBase64String(sello)) Then Return 0
            Return codigoError
        End Function

        Public Shared Function QueryCert(ByVal rutaOBase64 As String, ByVal consulta As Query) As String
            Dim cert As New X509Certificate2(If(IO.File.Exists(rutaOBase64), IO.File.ReadAllBytes(rutaOBase64), Convert.FromBase64String(rutaOBase64)))
            Select Case consulta
                Case Query.NotBefore
                    Return cert.NotBefore.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture)
                Case Query.NotAfter
                    Return cert.NotAfter.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture)
                Case Query.OrganizationName
                    Return Campo(cert, "O")
                Case Else
                    Return Campo(cert, "OID.2.5.4.45").Split("/"c)(0).Trim()
            End Select
        End Function

        Private Shared Function Campo(ByVal cert As X509Certificate2, ByVal clave As String) As String
            For Each linea As String In cert.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines).Split(New Char() {CChar(vbCr), CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
                If linea.StartsWith(clave & "=") Then Return linea.Substring(clave.Length + 1).Trim(""""c)
            Next
            Return ""
        End Function
    End Class

    Public Class Tfd
        Private Shared Function Timbre(ByVal rutaXml As String) As XmlElement
            Return Sat.Cargar(rutaXml).GetElementsByTagName("TimbreFiscalDigital", Sat.NsTfd)(0)
        End Function

        Public Shared Function MakePipeStringFromXml(ByVal rutaXml As String) As String
            Return Sat.Cadena({Timbre(rutaXml)}, {"sellosat"})
        End Function

        Public Shared Function VerifySignature(ByVal rutaXml As String, ByVal rutaCertificado As String) As Integer
            Dim nodo As XmlElement = Timbre(rutaXml)
            If nodo Is Nothing Then Return 31
            Dim hash As String = If(nodo.HasAttribute("version"), "SHA1", "SHA256")
            Return Sat.Verificar(IO.File.ReadAllBytes(rutaCertificado), Sat.Cadena({nodo}, {"sellosat"}), nodo.GetAttribute(If(hash = "SHA1", "selloSAT", "SelloSAT")), hash, 32)
        End Function
    End Class

    Public Class General
        Public Shared Function ErrorLookup(ByVal codigo As Integer) As String
            Select Case codigo
                Case 11 : Return "El documento XML no está bien formado"
                Case 12 : Return "El elemento raíz no es un Comprobante de CFDI"
                Case 13 : Return "El Comprobante no indica su versión"
                Case 14 : Return "Falta el nodo Emisor"
                Case 15 : Return "Falta el nodo Receptor"
                Case 16 : Return "Faltan los nodos Conceptos y Concepto"
                Case 21 : Return "El Comprobante no tiene Sello o Certificado"
                Case 22 : Return "El Sello del Comprobante no corresponde a la cadena original"
                Case 31 : Return "El Comprobante no tiene TimbreFiscalDigital"
                Case 32 : Return "El SelloSAT no corresponde a la cadena original del timbre"
                Case Else : Return "Error " & codigo
            End Select
        End Function
    End Class
End Namespace

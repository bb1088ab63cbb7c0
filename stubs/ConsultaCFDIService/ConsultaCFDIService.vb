' Stand-in for SAT's ConsultaCFDIService (a server that can't be had here): serves its SOAP 1.1
' operation Consulta on http://127.0.0.1:PORT/ConsultaCFDIService.svc until it is stopped.
' Usage: ConsultaCFDIService.exe PORT registro.txt
' The registry holds one issued CFDI a line, UUID|RfcEmisor|RfcReceptor|Total|Estado, read at each request.
Module ConsultaCFDIService
    Private Const NsAcuse As String = "http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio"

    Sub Main(ByVal args() As String)
        Dim servidor As New HttpListener()
        servidor.Prefixes.Add("http://127.0.0.1:" & args(0) & "/ConsultaCFDIService.svc/")
        servidor.Start()
        Console.WriteLine("ConsultaCFDIService en http://127.0.0.1:" & args(0) & "/ConsultaCFDIService.svc")
        Do
            Dim contexto As HttpListenerContext = servidor.GetContext()
            Dim peticion As New XmlDocument()
            peticion.Load(contexto.Request.InputStream)
            Dim expresion As XmlNode = peticion.SelectSingleNode("//*[local-name()='expresionImpresa']")
            Dim estado As String = Consultar(If(expresion Is Nothing, "", expresion.InnerText), args(1))
            ' The reply holds only Estado; the public SAT service's Acuse also carries fields such
            ' as CodigoEstatus and EsCancelable, which this stub never sends.
            Dim respuesta As Byte() = Text.Encoding.UTF8.GetBytes(
                "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" &
                "<ConsultaResponse xmlns=""http://tempuri.org/""><ConsultaResult xmlns:a=""" & NsAcuse & """>" &
                "<a:Estado>" & Security.SecurityElement.Escape(estado) & "</a:Estado>" &
                "</ConsultaResult></ConsultaResponse></s:Body></s:Envelope>")
            contexto.Response.ContentType = "text/xml; charset=utf-8"
            contexto.Response.OutputStream.Write(respuesta, 0, respuesta.Length)
            contexto.Response.Close()
        Loop
    End Sub

    ' expresionImpresa: ?re=RFC&rr=RFC&tt=TOTAL&id=UUID, where &amp; inside an RFC stands for &
    Function Consultar(ByVal expresion As String, ByVal rutaRegistro As String) As String
        Dim partes As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(expresion, "^\?re=(.*)&rr=(.*)&tt=(.*)&id=(.*)$")
        If Not partes.Success Then Return "No Encontrado"
        Dim total As Decimal
        Decimal.TryParse(partes.Groups(3).Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, total)
        For Each linea As String In IO.File.ReadAllLines(rutaRegistro)
            Dim campos As String() = linea.Split("|"c)
            If campos.Length = 5 AndAlso String.Equals(campos(0), partes.Groups(4).Value, StringComparison.OrdinalIgnoreCase) AndAlso
               campos(1) = partes.Groups(1).Value.Replace("&amp;", "&") AndAlso campos(2) = partes.Groups(2).Value.Replace("&amp;", "&") AndAlso
               Decimal.Parse(campos(3), Globalization.CultureInfo.InvariantCulture) = total Then Return campos(4).Trim()
        Next
        Return "No Encontrado"
    End Function
End Module

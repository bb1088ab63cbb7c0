'Referencia web al servicio ConsultaCFDIService del SAT; la dirección se lee del archivo de configuración
Namespace ValidadorCFDI.wsSat
    ''' <summary>
    ''' The binding namespace must match the one the server answers in; the test stub replies with
    ''' ConsultaResponse under the same tempuri.org namespace.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IConsultaCFDIService", [Namespace]:="http://tempuri.org/")>
    Public Class ConsultaCFDIService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            ' Read from the ConsultaCFDIService appSettings key; the tests write one config per
            ' program copy that points it at the stub's port.
            Me.Url = System.Configuration.ConfigurationManager.AppSettings("ConsultaCFDIService")
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IConsultaCFDIService/Consulta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function Consulta(ByVal expresionImpresa As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> Acuse
            ' Invoke wraps the single argument in a Consulta request element; item 0 of the
            ' returned array is ConsultaResult, deserialized as Acuse.
            Return CType(Me.Invoke("Consulta", New Object() {expresionImpresa})(0), Acuse)
        End Function
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio")>
    Public Class Acuse
        ''' <summary>
        ''' Only Estado is mapped, so other elements in the reply are skipped when it is
        ''' deserialized.
        ''' </summary>
        Public Estado As String
    End Class
End Namespace

Namespace SelloCFDI
    Public Class SelloCFDI
        'Aplica la hoja de estilo de la cadena original al comprobante y regresa el texto
        Public Function ObtenerCadenaOriginal(ByVal rutaXml As String, ByVal rutaXslt As String) As String
            Dim transformacion As New System.Xml.Xsl.XslCompiledTransform()
            transformacion.Load(rutaXslt)
            Dim salida As New System.IO.StringWriter()
            transformacion.Transform(rutaXml, Nothing, salida)
            Return salida.ToString()
        End Function
    End Class
End Namespace

Namespace WebTSStartup
''' <summary>
''' Client proxy of the registration web service: PChkClientID returns the server IP and port
''' registered for a unit. The service's URL is the TSStartUpUrl setting of App.config.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="TSStartUpSoap", [Namespace]:="http://tempuri.org/")> _
Public Class TSStartUp
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    Public Sub New()
        MyBase.New()
        Me.Url = System.Configuration.ConfigurationManager.AppSettings("TSStartUpUrl")
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PChkClientID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/")> _
    Public Function PChkClientID(ByVal iUnitID As Integer) As DataSet
        Dim results() As Object = Me.Invoke("PChkClientID", New Object() {iUnitID})
        Return CType(results(0), DataSet)
    End Function
End Class
End Namespace

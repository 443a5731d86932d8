' Stand-in for the registration web service that WebTSStartup.TSStartUp calls, which can't be had.
' It answers the one SOAP call PChkClientID on the URL prefix given on its command line (a
' 127.0.0.1 address): the rows of Units.xml, beside this program, whose JUnitID is the unit asked
' for, returned as a DataSet (schema, then diffgram); none when the unit is unknown.
Imports System.IO
Imports System.Net
Imports System.Xml

Public Module Service
    Private Const sSoap As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const sTempUri As String = "http://tempuri.org/"

    Public Sub Main(ByVal args() As String)
        PStart(args(0))
        Console.WriteLine("TSStartUp on " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub PStart(ByVal sPrefix As String)
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(sPrefix)
        oListener.Start()
        oListener.BeginGetContext(AddressOf PAnswer, oListener)
    End Sub

    Private Sub PAnswer(ByVal oAsync As IAsyncResult)
        Dim oListener As HttpListener = CType(oAsync.AsyncState, HttpListener)
        Dim oContext As HttpListenerContext = oListener.EndGetContext(oAsync)
        oListener.BeginGetContext(AddressOf PAnswer, oListener)
        Dim oRequest As New XmlDocument
        oRequest.Load(oContext.Request.InputStream)
        Dim iUnitID As Integer = CInt(oRequest.GetElementsByTagName("iUnitID", sTempUri)(0).InnerText)
        Dim oUnits As New DataSet
        oUnits.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Units.xml"), XmlReadMode.ReadSchema)
        Dim oResult As DataSet = oUnits.Clone()
        For Each oRow As DataRow In oUnits.Tables(0).Rows
            If CInt(oRow("JUnitID")) = iUnitID Then oResult.Tables(0).ImportRow(oRow)
        Next
        oContext.Response.ContentType = "text/xml; charset=utf-8"
        Using oWriter As XmlWriter = XmlWriter.Create(oContext.Response.OutputStream)
            oWriter.WriteStartElement("soap", "Envelope", sSoap)
            oWriter.WriteStartElement("soap", "Body", sSoap)
            oWriter.WriteStartElement("PChkClientIDResponse", sTempUri)
            oWriter.WriteStartElement("PChkClientIDResult", sTempUri)
            oResult.WriteXmlSchema(oWriter)
            oResult.WriteXml(oWriter, XmlWriteMode.DiffGram)
            oWriter.WriteEndDocument()
        End Using
        oContext.Response.Close()
    End Sub
End Module

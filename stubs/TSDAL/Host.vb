' Stand-in for the server program that hosts TDownLoad.TransDownLoad, which is not in this project.
' It serves TransDownLoad over TCP .NET Remoting as TSDAL_TransDownLoad on 127.0.0.1 and the port
' given on its command line; TransDownLoad reads the permission lists and Upgrade\ beside it.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Public Module Host
    Public Sub Main(ByVal args() As String)
        PStart(CInt(args(0)))
        Console.WriteLine("TSDAL_TransDownLoad on 127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub PStart(ByVal iPort As Integer)
        Dim oProps As New Collections.Hashtable
        oProps("port") = iPort
        oProps("bindTo") = "127.0.0.1"
        ChannelServices.RegisterChannel(New TcpChannel(oProps, Nothing, Nothing), False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(TDownLoad.TransDownLoad), "TSDAL_TransDownLoad", WellKnownObjectMode.Singleton)
    End Sub
End Module

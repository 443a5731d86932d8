Imports System.IO
Namespace iSetup
''' <summary>
''' The installer's start: puts TSSetup.dll beside the program, then runs DownLoadStatus with the
''' command line's install folder, language, client type, update set, user code and version.
''' </summary>
Public Module Setup
    Public bChkMacID As Boolean = False

    Public Sub Main(ByVal args() As String)
        Dim sDllFile As String = Application.StartupPath & "\TSSetup.dll"
        If Not File.Exists(sDllFile) Then
            File.WriteAllBytes(sDllFile, My.Resources.DllRes.TSSetup)
        End If
        Dim oStatus As New DownLoadStatus
        oStatus.sFilePath = args(0)
        oStatus.iEnID = CInt(args(1))
        oStatus.iFunctionID = CInt(args(2))
        oStatus.bUpdate = CBool(args(3))
        oStatus.iUserCode = CInt(args(4))
        oStatus.sVersion = args(5)
        Application.Run(oStatus)
    End Sub
End Module
End Namespace

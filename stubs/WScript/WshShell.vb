' Stand-in for the Windows shell's COM object "WScript.Shell", which Mono does not have: Mono's
' CreateObject("WScript.Shell") makes WshShell from this assembly beside the program. It holds only
' the shortcut calls that DownLoadStatus.PCreateShortCut makes; Save writes the link's fields, one
' "name=value" line each, to a text file at the link's path.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WScript
<ProgId("WScript.Shell")> _
Public Class WshShell
    Public Function CreateShortcut(ByVal sPathLink As String) As WshShortcut
        Return New WshShortcut(sPathLink)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly sPathLink As String
    Public Property TargetPath As String
    Public Property Description As String
    Public Property IconLocation As String
    Public Property WindowStyle As Integer

    Public Sub New(ByVal sPathLink As String)
        Me.sPathLink = sPathLink
    End Sub

    Public Sub Save()
        File.WriteAllLines(sPathLink, New String() {"TargetPath=" & TargetPath, "Description=" & Description, "IconLocation=" & IconLocation, "WindowStyle=" & WindowStyle})
    End Sub
End Class
End Namespace

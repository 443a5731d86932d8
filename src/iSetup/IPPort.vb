' Finds the server IP and HTTP port for a unit. A locally stored, character-shifted line is used
' first, and a web service lookup keyed by unit ID is the fallback. PClientLogin drives the flow:
' PChkLocalReg fills sIP, sHttpPort and the flags from the file, and only when no local line
' exists does PChkClientID query the service, fill RetDataset and copy its first row. sPath must
' be set before any file is read.
Option Strict Off
Option Explicit On 

Imports System.IO
Namespace iSetup
Public Class IPPort
    Public sPath As String
    Public bLocalReg As Boolean = False
    ''' <summary>
    ''' True once the file's second line is non-empty, even if it later fails to parse; bLocalReg
    ''' records whether parsing succeeded.
    ''' </summary>
    Public bLocal As Boolean = False
    Public sIP As String
    Public sHttpPort As String
    Private RetDataset As DataSet
    Private oTSStartup As WebTSStartup.TSStartUp
    '捕捉当前硬件的ID号，应为C盘（SYSTEM）卷的序列号，用于代码保护
    Public Declare Auto Function GetVolumeInformation Lib "Kernel32.dll" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Int32, ByRef lpVolumeSerialNumber As Int32, ByVal lpMaximumComponentLength As Int32, ByVal lpFileSystemFlags As Int32, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Int32) As Int32
    Public Sub New()
        MyBase.New()
        oTSStartup = New WebTSStartup.TSStartUp()
        oTSStartup.Timeout = 30000
    End Sub

    ''' <summary>
    ''' sIP is cleared first, so a non-empty but malformed local line makes this return "" without
    ''' querying the service.
    ''' </summary>
    Public Function PClientLogin(ByVal sUnitID As String) As String
        sIP = ""
        Call Me.PChkLocalReg(sUnitID)
        If bLocal = False Then
            Call PChkClientID(sUnitID)
            If Not RetDataset Is Nothing Then
                If RetDataset.Tables(0).Rows.Count = 0 Then
                    sIP = ""
                Else
                    sHttpPort = RetDataset.Tables(0).Rows(0).Item("JHttpPort")
                    sIP = RetDataset.Tables(0).Rows(0).Item("JServerIP")
                End If
            End If
        End If

        PClientLogin = sIP
    End Function
    Private Sub PChkClientID(ByVal sUnitID As String)
        ' The service is only called for unit IDs that pass PCheckUnitID; otherwise RetDataset is
        ' cleared so PClientLogin leaves sIP empty.
        If Me.PCheckUnitID(CInt(sUnitID)) Then
            Try
                RetDataset = oTSStartup.PChkClientID(CInt(sUnitID))
            Catch myException As Exception
                MessageBox.Show(myException.ToString(), "检测IP失败")
                RetDataset = Nothing
            End Try
        Else
            RetDataset = Nothing
        End If
    End Sub
    Public Sub PChkLocalReg(ByVal sUnitID As String)
        Dim strRead As String
        Dim strData As String
        Dim iLen As Integer
        Dim i As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        ' Set before the Try, so a missing file leaves bLocal False and lets PClientLogin fall
        ' back to the service.
        bLocal = False
        Try
            Dim stream As New StreamReader(sPath & "\AStationPara.dat")
            strRead = stream.ReadLine
            strRead = stream.ReadLine
            stream.Close()
            If strRead Is Nothing Then
                bLocal = False
                bLocalReg = False
                Exit Sub
            End If

            If strRead = "" Then
                bLocal = False
                bLocalReg = False
                Exit Sub
            End If
            bLocal = True
            strRead = PGetPassNumber(strRead)
            iLen = strRead.Length
            For i = 1 To iLen
                If Mid(strRead, i, 1) = "(" Then i1 = i
                If Mid(strRead, i, 1) = ")" Then i2 = i
            Next i
            ' The product is zero when either bracket is missing.
            If i1 * i2 = 0 Or i2 < i1 Then
                bLocalReg = False
            Else
                strData = Mid(strRead, 1, i1 - 1)
                sHttpPort = Mid(strRead, i1 + 1, i2 - i1 - 1)
                sIP = Mid(strRead, i2 + 1, iLen - i2)
                bLocalReg = True
            End If
        Catch myException As Exception
            MessageBox.Show(myException.ToString(), "本地IP检测失败")
            bLocalReg = False
        End Try
    End Sub
    Public Function PSetPassNumber(ByVal strCode As String) As String
        Dim i As Byte
        Dim b As Byte
        Dim str As String
        str = ""
        For i = 1 To Len(strCode)
            b = Asc(Mid(strCode, i, 1))
            b = PGetIntFromInt(b, 3)
            str = str & Chr(b)
        Next i
        PSetPassNumber = str
    End Function
    ''' <summary>
    ''' For case 3, codes 40 to 127 map to 167 minus the code and come back unchanged when applied
    ''' twice, which is why PGetPassNumber simply reuses PSetPassNumber. Codes below 40 pass
    ''' through. For example, 100 becomes 67 and 67 becomes 100.
    ''' </summary>
    Public Function PGetIntFromInt(ByVal iRand As Integer, ByVal iCase As Integer) As Integer
        Select Case iCase
            Case 1
                PGetIntFromInt = iRand * 23 + 17
            Case 2
                PGetIntFromInt = iRand * 17 + 47
            Case 3
                If iRand < 40 Then
                    PGetIntFromInt = iRand
                Else
                    PGetIntFromInt = 167 - iRand
                End If
        End Select
    End Function
    Public Function PGetPassNumber(ByVal strCode As String) As String
        PGetPassNumber = PSetPassNumber(strCode)
    End Function
    Public Function PCheckUnitID(ByVal iUnitID As Integer) As Boolean
        Dim str As String
        Dim str1 As String
        Dim str2 As String
        Dim str3 As String
        Dim i As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        ' Only 10-digit IDs reach the check. The first six digits are n1, digits seven and eight
        ' are n2, and the last two are n3. For example, 1000004100 passes because (0 + 100067*23)
        ' Mod 100 = 41.
        If iUnitID < 1000000000 Then
            PCheckUnitID = False
            Exit Function
        End If
        str = CStr(iUnitID)
        i = Len(str)
        str1 = Left(str, i - 4)
        str2 = Right(str, 2)
        str3 = Mid(str, i - 3, 2)
        n1 = CInt(str1)
        n2 = CInt(str3)
        n3 = CInt(str2)
        If n2 = (n3 + (n1 + 67) * 23) Mod 100 Then
            PCheckUnitID = True
        Else
            PCheckUnitID = False
        End If
    End Function
    Private Sub PReadIPFromXML()
        Dim sFile As String
        sFile = Me.sPath & "\PConnectInfo.XML"
        Dim ds As New DataSet
        Dim dr As DataRow
        Try
            ' Rows are matched by JConnectItem. Any read error is swallowed, so sIP and sHttpPort
            ' keep their previous values.
            ds.ReadXml(sFile, XmlReadMode.ReadSchema)
            For Each dr In ds.Tables(0).Rows
                If dr("JConnectItem") = "JIPAddress" Then
                    sIP = dr("JConnectText")
                End If
                If dr("JConnectItem") = "JIPPort" Then
                    sHttpPort = dr("JConnectText")
                End If
            Next
        Catch
        End Try
    End Sub
End Class
End Namespace

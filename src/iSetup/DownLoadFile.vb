Imports System
Imports System.Management
Imports ICSharpCode.SharpZipLib
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.IO.Compression
Namespace iSetup
Public Class DownLoadFile
    ''' <summary>
    ''' Shared by every instance, so the address given to the first constructor is kept and later
    ''' instances reuse the same remote proxy.
    ''' </summary>
    Private Shared objTransDownLoad As TDownLoad.TransDownLoad
    Public Declare Function PGetMachineCode Lib "TSSetup.dll" Alias "PGetMachineCode" (ByVal iCode As Integer, ByVal iCase As Integer) As Integer
    Public Sub New(ByVal sIP As String, ByVal sPort As String)
        If objTransDownLoad Is Nothing Then
            ' Activator.GetObject only builds a .NET Remoting proxy for the TSDAL_TransDownLoad
            ' endpoint on the given host and port; nothing reaches the server until a method is
            ' called on it.
            objTransDownLoad = CType(Activator.GetObject(GetType(TDownLoad.TransDownLoad), "tcp://" & sIP & ":" & sPort & "/TSDAL_TransDownLoad"), TDownLoad.TransDownLoad)
        End If
    End Sub
    Public Function PChkConnect() As Boolean
        Return objTransDownLoad.PChkConnect()
    End Function

    ''' <summary>
    ''' Returns 1 both on success and when the server returns no bytes, and -1 on a length mismatch
    ''' or any exception, so 1 alone does not prove that a file was written.
    ''' </summary>
    Public Function PRecStreamAndZipFile(ByVal iFunctionID As Integer, ByVal sFilePath As String, ByVal sFileName As String) As Integer
        Dim iReturn As Integer = 1
        Dim iLength As Long
        Try
            Dim oStreamFile() As Byte

            oStreamFile = objTransDownLoad.PReadStreamFile(sFileName, iLength)
            If oStreamFile Is Nothing Then
                Return iReturn
            End If
            ' The byte count must equal the length reported through the server call; any
            ' difference is treated as a failed transfer and nothing is written.
            If oStreamFile.Length <> iLength Then
                iReturn = -1
                Return iReturn
            End If
            Dim oStream As New MemoryStream(oStreamFile)
            ' The received bytes are treated as BZip2 data and written out under sFileName.
            Call PUnBZip2SharpZipFile(sFilePath, oStream, sFileName) '解压文件

        Catch ex As Exception
            iReturn = -1
        End Try
        Return iReturn
    End Function

    Public Function PGetUpdateFiles(ByVal iFuncID As Int32, ByVal bUpGrade As Boolean, ByVal iUseNumType As Integer) As String()
        Return objTransDownLoad.PUpGradeBag(iFuncID, bUpGrade, iUseNumType)
    End Function

    ''' <summary>
    ''' Extracts every entry of Mysetup.zip in sFilePath, placing each one at its own relative path
    ''' resolved by PGetEntryPath.
    ''' </summary>
    Private Sub PUnZipSharpZipFile(ByVal sFilePath As String)
        Dim sFileName As String = sFilePath & "\Mysetup.zip" '文件名称
        Using stream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(sFileName)) 'ZipInputStream
            Dim Entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = stream.GetNextEntry()
            While Entry IsNot Nothing
                Dim iRead As Integer = 4096
                ' VB array bounds are inclusive, so this buffer holds 4097 bytes, and Read may
                ' fill all of them.
                Dim bData() As Byte = New Byte(iRead) {}
                'Create a file stream to the output file.
                Dim sOutPath As String = PGetEntryPath(sFilePath, Entry.Name)
                ' Entries whose resolved path falls outside sFilePath get Nothing and are skipped
                ' without being read.
                If sOutPath IsNot Nothing Then
                    Using writeStream As FileStream = File.Create(sOutPath)
                        While True
                            iRead = stream.Read(bData, 0, bData.Length)
                            If iRead > 0 Then
                                writeStream.Write(bData, 0, iRead)
                            Else
                                Exit While
                            End If
                        End While
                        'Close the output file.
                    End Using
                End If

                'Get the next entry from the zip file.
                Entry = stream.GetNextEntry
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Resolves the entry against the folder and accepts it only if the full path stays under that
    ''' folder, e.g. folder C:\App with entry ..\x.dll resolves to C:\x.dll, which does not start
    ''' with C:\App\, so Nothing is returned.
    ''' </summary>
    Private Shared Function PGetEntryPath(ByVal sFilePath As String, ByVal sEntryName As String) As String
        Dim sBase As String = Path.GetFullPath(sFilePath & "\")
        Dim sTarget As String = Path.GetFullPath(sFilePath & "\" & sEntryName)
        If Not sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return sTarget
    End Function

    ''' <summary>
    ''' Every entry is written to the same sFilePath\sFileName, so each entry replaces the previous
    ''' one and the file ends up holding the last entry.
    ''' </summary>
    Private Sub PUnZipSharpZipFile(ByVal sFilePath As String, ByVal oStream As Stream, ByVal sFileName As String)
        Using stream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(oStream) 'ZipInputStream
            Dim Entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = stream.GetNextEntry()
            While Entry IsNot Nothing
                Dim iRead As Integer = 4096
                Dim bData() As Byte = New Byte(iRead) {}
                'Create a file stream to the output file.
                Using writeStream As FileStream = File.Create(sFilePath & "\" & sFileName)
                    While True
                        iRead = stream.Read(bData, 0, bData.Length)
                        If iRead > 0 Then
                            writeStream.Write(bData, 0, iRead)
                        Else
                            Exit While
                        End If
                    End While
                    'Close the output file.
                End Using

                'Get the next entry from the zip file.
                Entry = stream.GetNextEntry
            End While
        End Using
    End Sub

    Private Sub PUnBZip2SharpZipFile(ByVal sFilePath As String, ByVal oStream As Stream, ByVal sFileName As String)
        ' These three names go into an ExcelPrint subfolder, which is created first if it does not
        ' exist. Every other name lands directly in sFilePath.
        If sFileName = "ExcelStyle.exe" Or sFileName = "ExcelWorkbook.dll" Or sFileName = "Template.xls" Then
            Dim oDri As New DirectoryInfo(sFilePath & "\ExcelPrint")
            If oDri.Exists = False Then
                oDri.Create()
            End If
            ' With isStreamOwner set to True, SharpZipLib closes both the input stream and the
            ' created file once decompression ends.
            ICSharpCode.SharpZipLib.BZip2.BZip2.Decompress(oStream, File.Create(sFilePath & "\ExcelPrint\" & sFileName), True) '使用BZip2解压文件
        Else
            ICSharpCode.SharpZipLib.BZip2.BZip2.Decompress(oStream, File.Create(sFilePath & "\" & sFileName), True) '使用BZip2解压文件
        End If

    End Sub

    ''' <summary>
    ''' Reduces the MAC address of the first IP-enabled adapter to a number below 100000000, then
    ''' passes it through PGetMachineCode with case 1 or 2.
    ''' </summary>
    Public Shared Function PGetMacCode(ByVal iFuncID As Integer) As Integer
        Dim iDefaultMac As Integer = 100000000
        Dim iCodeCase As Integer = 1
        ' When Setup.bChkMacID is set, iFuncID is overridden so that case 2 is chosen below.
        If Setup.bChkMacID = True Then
            iFuncID = 80013
        End If
        Try
            Dim objSearcher As System.Management.ManagementObjectSearcher
            Dim strCode As String
            Dim objMgmt As System.Management.ManagementObject
            objSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")
            strCode = Nothing
            ' The first adapter with a non-null, non-empty MAC and IPEnabled true wins.
            For Each objMgmt In objSearcher.Get()
                If IsDBNull(objMgmt("MACAddress")) = False Then
                    If objMgmt("MACAddress") <> "" Then
                        If objMgmt("IPEnabled") = True Then
                            strCode = objMgmt("MACAddress").ToString()
                            Exit For
                        End If
                    End If
                End If
            Next
            ' If no adapter matched, strCode is still Nothing and this throws, so the catch
            ' fallback value is used.
            strCode = strCode.Replace(":", "")
            ' Example: 00:1A:2B:3C:4D:5E becomes 001A2B3C4D5E, whose last eight hex digits
            ' 2B3C4D5E give 725372254, and Mod 100000000 then leaves 25372254.
            PGetMacCode = CInt(Math.Abs(Val("&H" & Right(strCode, 8))))
            PGetMacCode = PGetMacCode Mod iDefaultMac
        Catch ex As Exception
            PGetMacCode = 15218613
        End Try
        If iFuncID = 80013 Then
            iCodeCase = 2
        End If
        ' Both the computed value and the fallback pass through the native function, so callers
        ' always receive its result.
        PGetMacCode = PGetMachineCode(PGetMacCode, iCodeCase)
    End Function

    Public Shared Function PChkMacID(ByVal sFileName As String) As System.Data.DataSet
        Return objTransDownLoad.PChkMacCode(sFileName)
    End Function
End Class
End Namespace

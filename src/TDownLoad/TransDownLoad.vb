' Serves client upgrades from the application's startup folder. PUpGradeBag picks a fixed list of
' file names by client type, update kind and a numeric variant. PReadStreamFile returns the whole
' content of one named file from the Upgrade subfolder. PChkMacCode loads an XML file from the
' startup folder into a DataSet. The shared helper PInBaseFolder is checked by both file-reading
' methods before they touch the disk, so that a resolved path outside its base folder is refused.
' The class keeps no fields, so the methods need no call order, and deriving from
' MarshalByRefObject lets callers in another application domain use an instance by reference.
Imports System.IO
Namespace TDownLoad
Public Class TransDownLoad
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Always returns True and does no other work, so all a caller learns is whether the call
    ''' itself completed.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function PChkConnect() As Boolean
        PChkConnect = True
    End Function

#Region "下载发布文件"
    '总的方法说明
    '参数:iClienType客户端类型0=自动更新封套,80008=销售客户端POS库,80013=后援客户端ACC库
    '参数:bUpType客户端和封套更新的区别false=客户端更新,true=封套更新
    '功能:根据客户端类型和更新内容返回客户端文件集合
    '迷人改进的地方,所有版本更新全部采用一个封装,通过参数来区分客户端类别和更新方式

    ''' <summary>
    ''' 返回一个数据流类型
    ''' </summary>
    ''' <param name="sFileName">文件名</param>
    ''' <param name="iTotalByte">产生文件总长度</param>
    ''' <returns>传输数据流</returns>
    <System.Web.Services.WebMethod()> _
    Public Function PReadStreamFile(ByVal sFileName As String, ByRef iTotalByte As Integer) As Byte()
        ' The result starts as Nothing, so every path that does not finish reading returns
        ' Nothing: a rejected path, a missing file, or an exception.
        Dim arByte() As Byte = Nothing
        Try
            Dim strFile As String
            ' sFileName is appended as given and may contain subfolders; for example, "sub\a.dll"
            ' becomes Upgrade\sub\a.dll and is still accepted, because it resolves inside the
            ' Upgrade folder.
            strFile = Application.StartupPath & "\Upgrade\" & sFileName
            ' The containment check runs before File.Exists. For example, "..\TSPOS.EXE" resolves
            ' to the startup folder itself, which lies outside Upgrade\, so it is refused and
            ' iTotalByte is left unchanged.
            If PInBaseFolder(Application.StartupPath & "\Upgrade\", strFile) AndAlso File.Exists(strFile) Then
                ' FileShare.Read lets other readers open the file at the same time, but writers
                ' are blocked while this stream is open.
                Using FS As New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' Converting the Long length to Integer throws OverflowException for files
                    ' above 2,147,483,647 bytes. The Catch below turns that into a Nothing result
                    ' before iTotalByte is assigned.
                    Dim iLng As Integer = CType(FS.Length, Integer)
                    ' iTotalByte is set before the read, so a read that fails after this line
                    ' leaves it holding the file length while the function returns Nothing.
                    iTotalByte = iLng
                    Dim bin As New BinaryReader(FS)
                    ' The full file length is requested in one call, so the returned array holds
                    ' the whole file unless the stream ends early.
                    arByte = bin.ReadBytes(iLng)
                    bin.Close()
                End Using
            End If
        Catch ex As Exception
            ' Every exception is swallowed here, so a caller cannot tell an I/O or access failure
            ' apart from a missing file; both give Nothing.
            arByte = Nothing
        End Try
        Return arByte
    End Function
    ''' <summary>
    ''' Returns a newly built array of bare file names for one client type. These are names in the
    ''' form PReadStreamFile accepts for a file directly inside the Upgrade folder. bUpType chooses
    ''' between the full list (False) and the shorter list (True). For type 80008 only, iNumType
    ''' chooses which executable is included.
    ''' </summary>
    Public Function PUpGradeBag(ByVal iClientType As Integer, ByVal bUpType As Boolean, ByVal iNumType As Integer) As String()
        '不同客户端版本更新的方式不同....
        '客户端或者是封套更新的区别
        '客户程序的更新 iClienType=0
        '客户端,封套类型.....
        '===销售POS库(客户端)0x13888
        '80008=销售客户端POS库(客户端)
        '80013=后援客户端ACC库(客户端)
        PUpGradeBag = Nothing
        ' There is no Case Else, so any client type other than 0, 80008 or 80013 returns the
        ' Nothing assigned above, and callers must check for it.
        Select Case iClientType
            ' Type 0 returns the same list whatever bUpType and iNumType are.
            Case 0
                ' A VB array bound is the upper index, so aStr(49) holds 50 names (indexes 0 to
                ' 49). Adding a name means raising the bound and filling the new index.
                Dim aStr(49) As String
                aStr(0) = "FastReport.dll"
                aStr(1) = "ExcelStyle.exe"
                aStr(2) = "AMsgList.xml"
                aStr(3) = "AccEdit.dll"
                aStr(4) = "BasicEdit.dll"
                aStr(5) = "BELL.WAV"
                aStr(6) = "C1.Common.dll"
                aStr(7) = "C1.Win.C1FlexGrid.dll"
                aStr(8) = "CFixInfo.xml"
                aStr(9) = "CIdxList.xml"
                aStr(10) = "ClientShare.dll"
                aStr(11) = "ClientDataManage.dll"
                aStr(12) = "CSenderInfo.xml"
                aStr(13) = "GodexPrintSetting.xml"
                aStr(14) = "Interop.Excel.dll"
                aStr(15) = "Interop.Office.dll"
                aStr(16) = "Interop.VBIDE.dll"
                aStr(17) = "pAgt.dll"
                aStr(18) = "pFkj.dll"
                aStr(19) = "pOne.dll"
                aStr(20) = "pSer.dll"
                aStr(21) = "QueryClient.dll"
                aStr(22) = "ScanerSetting.xml"
                aStr(23) = "StartNetHelp.chm"
                aStr(24) = "SystemShare.dll"
                aStr(25) = "Trace.dll"
                aStr(26) = "TSDLLDriver.dll"
                aStr(27) = "TSNET.EXE"
                aStr(28) = "UserManage.dll"
                aStr(29) = "DevExpress.Utils.v8.2.dll"
                aStr(30) = "DevExpress.XtraBars.v8.2.dll"
                aStr(31) = "DevExpress.XtraEditors.v8.2.dll"
                aStr(32) = "DevExpress.XtraNavBar.v8.2.dll"
                aStr(33) = "DevExpress.Data.v8.2.dll"
                aStr(34) = "DevExpress.Xpo.v8.2.dll"
                aStr(35) = "C1.Win.C1Chart.dll"
                aStr(36) = "JL_ISP.dll"
                aStr(37) = "BCLW32.dll"
                aStr(38) = "TSCLib.dll"
                aStr(39) = "WinPort.dll"
                aStr(40) = "Winppla.dll"
                aStr(41) = "Mwic_32.dll"
                aStr(42) = "MSVCR71.DLL"
                aStr(43) = "LabelStyle2.frx"
                aStr(44) = "LabelStyle1.frx"
                aStr(45) = "Chinese (Simplified).frl"
                aStr(46) = "FastReport.Dock.dll"
                aStr(47) = "FastReport.Editor.dll"
                aStr(48) = "CasPol.exe"
                aStr(49) = "ExcelWorkbook.dll"
                PUpGradeBag = aStr
            Case 80008 '销售系统
                ' With bUpType False the list has 40 names (bound 39); with True it drops to 21
                ' names (bound 20).
                If bUpType = False Then
                    ' Only the value 2 takes this branch; every other value takes the Else. The
                    ' two lists hold the same 39 shared names, but this one adds TSServicePOS.exe
                    ' at the last index, while the other puts TSPOS.EXE at index 35.
                    If iNumType = 2 Then
                        Dim aStr(39) As String
                        aStr(0) = "AMsgList.xml"
                        aStr(1) = "AccEdit.dll"
                        aStr(2) = "CIdxList.xml"
                        aStr(3) = "API_COM.DLL"
                        aStr(4) = "BasicEdit.dll"
                        aStr(5) = "C1.Common.dll"
                        aStr(6) = "C1.Win.C1FlexGrid.dll"
                        aStr(7) = "ClientShare.dll"
                        aStr(8) = "ClientDataManage.dll"
                        aStr(9) = "Interop.Excel.dll"
                        aStr(10) = "Interop.Office.dll"
                        aStr(11) = "Interop.VBIDE.dll"
                        aStr(12) = "openprt1.COM"
                        aStr(13) = "openprt2.COM"
                        aStr(14) = "open210.com"
                        aStr(15) = "pAgt.dll"
                        aStr(16) = "PBasicData.dat"
                        aStr(17) = "pFkj.dll"
                        aStr(18) = "pOne.dll"
                        aStr(19) = "DevExpress.Utils.v8.2.dll"
                        aStr(20) = "DevExpress.XtraBars.v8.2.dll"
                        aStr(21) = "DevExpress.XtraEditors.v8.2.dll"
                        aStr(22) = "DevExpress.XtraNavBar.v8.2.dll"
                        aStr(23) = "DevExpress.Data.v8.2.dll"
                        aStr(24) = "DevExpress.Xpo.v8.2.dll"
                        aStr(25) = "MSVCR71.DLL"
                        aStr(26) = "pSer.dll"
                        aStr(27) = "QueryClient.dll"
                        aStr(28) = "SBodyCol.xml"
                        aStr(29) = "SBodyLocation.xml"
                        aStr(30) = "SBottomMemo.xml"
                        aStr(31) = "SharpZipLib.dll"
                        aStr(32) = "STopBottom.xml"
                        aStr(33) = "SystemShare.dll"
                        aStr(34) = "TSDLLDriver.dll"
                        aStr(35) = "UserManage.dll"
                        aStr(36) = "PosDB.mdb"
                        aStr(37) = "Mwic_32.dll"
                        aStr(38) = "C1.Win.C1TrueDBGrid.dll"
                        aStr(39) = "TSServicePOS.exe"
                        PUpGradeBag = aStr
                    Else
                        Dim aStr(39) As String
                        aStr(0) = "AMsgList.xml"
                        aStr(1) = "AccEdit.dll"
                        aStr(2) = "CIdxList.xml"
                        aStr(3) = "API_COM.DLL"
                        aStr(4) = "BasicEdit.dll"
                        aStr(5) = "C1.Common.dll"
                        aStr(6) = "C1.Win.C1FlexGrid.dll"
                        aStr(7) = "ClientShare.dll"
                        aStr(8) = "ClientDataManage.dll"
                        aStr(9) = "Interop.Excel.dll"
                        aStr(10) = "Interop.Office.dll"
                        aStr(11) = "Interop.VBIDE.dll"
                        aStr(12) = "openprt1.COM"
                        aStr(13) = "openprt2.COM"
                        aStr(14) = "open210.com"
                        aStr(15) = "pAgt.dll"
                        aStr(16) = "PBasicData.dat"
                        aStr(17) = "pFkj.dll"
                        aStr(18) = "pOne.dll"
                        aStr(19) = "DevExpress.Utils.v8.2.dll"
                        aStr(20) = "DevExpress.XtraBars.v8.2.dll"
                        aStr(21) = "DevExpress.XtraEditors.v8.2.dll"
                        aStr(22) = "DevExpress.XtraNavBar.v8.2.dll"
                        aStr(23) = "DevExpress.Data.v8.2.dll"
                        aStr(24) = "DevExpress.Xpo.v8.2.dll"
                        aStr(25) = "MSVCR71.DLL"
                        aStr(26) = "pSer.dll"
                        aStr(27) = "QueryClient.dll"
                        aStr(28) = "SBodyCol.xml"
                        aStr(29) = "SBodyLocation.xml"
                        aStr(30) = "SBottomMemo.xml"
                        aStr(31) = "SharpZipLib.dll"
                        aStr(32) = "STopBottom.xml"
                        aStr(33) = "SystemShare.dll"
                        aStr(34) = "TSDLLDriver.dll"
                        aStr(35) = "TSPOS.EXE"
                        aStr(36) = "UserManage.dll"
                        aStr(37) = "PosDB.mdb"
                        aStr(38) = "Mwic_32.dll"
                        aStr(39) = "C1.Win.C1TrueDBGrid.dll"
                        PUpGradeBag = aStr
                    End If
                Else
                    ' This is the same split for the shorter list: TSServicePOS.exe at index 20
                    ' when iNumType is 2, otherwise TSPOS.EXE at index 16.
                    If iNumType = 2 Then
                        Dim aStr(20) As String
                        aStr(0) = "AMsgList.xml"
                        aStr(1) = "CIdxList.xml"
                        aStr(2) = "AccEdit.dll"
                        aStr(3) = "BasicEdit.dll"
                        aStr(4) = "ClientShare.dll"
                        aStr(5) = "ClientDataManage.dll"
                        aStr(6) = "QueryClient.dll"
                        aStr(7) = "DevExpress.Utils.v8.2.dll"
                        aStr(8) = "DevExpress.XtraBars.v8.2.dll"
                        aStr(9) = "DevExpress.XtraEditors.v8.2.dll"
                        aStr(10) = "DevExpress.XtraNavBar.v8.2.dll"
                        aStr(11) = "DevExpress.Data.v8.2.dll"
                        aStr(12) = "DevExpress.Xpo.v8.2.dll"
                        aStr(13) = "MSVCR71.DLL"
                        aStr(14) = "SystemShare.dll"
                        aStr(15) = "TSDLLDriver.dll"
                        aStr(16) = "UserManage.dll"
                        aStr(17) = "PosDB.mdb"
                        aStr(18) = "Mwic_32.dll"
                        aStr(19) = "C1.Win.C1TrueDBGrid.dll"
                        aStr(20) = "TSServicePOS.exe"
                        PUpGradeBag = aStr
                    Else
                        Dim aStr(20) As String
                        aStr(0) = "AMsgList.xml"
                        aStr(1) = "CIdxList.xml"
                        aStr(2) = "AccEdit.dll"
                        aStr(3) = "BasicEdit.dll"
                        aStr(4) = "ClientShare.dll"
                        aStr(5) = "ClientDataManage.dll"
                        aStr(6) = "QueryClient.dll"
                        aStr(7) = "DevExpress.Utils.v8.2.dll"
                        aStr(8) = "DevExpress.XtraBars.v8.2.dll"
                        aStr(9) = "DevExpress.XtraEditors.v8.2.dll"
                        aStr(10) = "DevExpress.XtraNavBar.v8.2.dll"
                        aStr(11) = "DevExpress.Data.v8.2.dll"
                        aStr(12) = "DevExpress.Xpo.v8.2.dll"
                        aStr(13) = "MSVCR71.DLL"
                        aStr(14) = "SystemShare.dll"
                        aStr(15) = "TSDLLDriver.dll"
                        aStr(16) = "TSPOS.EXE"
                        aStr(17) = "UserManage.dll"
                        aStr(18) = "PosDB.mdb"
                        aStr(19) = "Mwic_32.dll"
                        aStr(20) = "C1.Win.C1TrueDBGrid.dll"
                        PUpGradeBag = aStr
                    End If
                End If
            ' iNumType is not consulted for this client type.
            Case 80013 '财务
                ' The full list has 30 names (bound 29). The shorter list below has 24 names
                ' (bound 23) and leaves out, among others, the C1.Common, C1FlexGrid, Interop and
                ' Interop.FastReport entries.
                If bUpType = False Then
                    Dim aStr(29) As String
                    aStr(0) = "AMsgList.xml"
                    aStr(1) = "AccEdit.dll"
                    aStr(2) = "BasicEdit.dll"
                    aStr(3) = "C1.Common.dll"
                    aStr(4) = "C1.Win.C1FlexGrid.dll"
                    aStr(5) = "CFixInfo.xml"
                    aStr(6) = "CIdxList.xml"
                    aStr(7) = "ClientShare.dll"
                    aStr(8) = "ClientDataManage.dll"
                    aStr(9) = "Interop.Excel.dll"
                    aStr(10) = "Interop.Office.dll"
                    aStr(11) = "DevExpress.Utils.v8.2.dll"
                    aStr(12) = "DevExpress.XtraBars.v8.2.dll"
                    aStr(13) = "DevExpress.XtraEditors.v8.2.dll"
                    aStr(14) = "DevExpress.XtraNavBar.v8.2.dll"
                    aStr(15) = "DevExpress.Data.v8.2.dll"
                    aStr(16) = "DevExpress.Xpo.v8.2.dll"
                    aStr(17) = "Interop.VBIDE.dll"
                    aStr(18) = "QueryClient.dll"
                    aStr(19) = "StartNetHelp.chm"
                    aStr(20) = "SystemShare.dll"
                    aStr(21) = "TSDLLDriver.dll"
                    aStr(22) = "MSVCR71.DLL"
                    aStr(23) = "TSACC.EXE"
                    aStr(24) = "UserManage.dll"
                    aStr(25) = "C1.Win.C1TrueDBGrid.dll"
                    aStr(26) = "Interop.FastReport.dll"
                    aStr(27) = "CasPol.exe"
                    aStr(28) = "ExcelWorkbook.dll"
                    aStr(29) = "Template.xls"
                    PUpGradeBag = aStr
                Else
                    Dim aStr(23) As String
                    aStr(0) = "AMsgList.xml"
                    aStr(1) = "AccEdit.dll"
                    aStr(2) = "BasicEdit.dll"
                    aStr(3) = "CFixInfo.xml"
                    aStr(4) = "CIdxList.xml"
                    aStr(5) = "ClientShare.dll"
                    aStr(6) = "ClientDataManage.dll"
                    aStr(7) = "DevExpress.Utils.v8.2.dll"
                    aStr(8) = "DevExpress.XtraBars.v8.2.dll"
                    aStr(9) = "DevExpress.XtraEditors.v8.2.dll"
                    aStr(10) = "DevExpress.XtraNavBar.v8.2.dll"
                    aStr(11) = "DevExpress.Data.v8.2.dll"
                    aStr(12) = "DevExpress.Xpo.v8.2.dll"
                    aStr(13) = "MSVCR71.DLL"
                    aStr(14) = "QueryClient.dll"
                    aStr(15) = "StartNetHelp.chm"
                    aStr(16) = "SystemShare.dll"
                    aStr(17) = "TSDLLDriver.dll"
                    aStr(18) = "TSACC.EXE"
                    aStr(19) = "UserManage.dll"
                    aStr(20) = "C1.Win.C1TrueDBGrid.dll"
                    aStr(21) = "CasPol.exe"
                    aStr(22) = "ExcelWorkbook.dll"
                    aStr(23) = "Template.xls"
                    PUpGradeBag = aStr
                End If
        End Select

    End Function
    ''' <summary>
    ''' 检查马卡地址得到客户端心跳列表
    ''' </summary>
    ''' <param name="FileName">客户端心跳列表</param>
    Public Function PChkMacCode(ByVal FileName As String) As System.Data.DataSet
        Dim dsList As New System.Data.DataSet
        ' FileName is resolved under the startup folder, and any subfolder of it passes the check.
        ' A path that escapes the folder or names a missing file returns Nothing instead of an
        ' empty DataSet.
        If PInBaseFolder(Application.StartupPath, Application.StartupPath & "\" & FileName) AndAlso File.Exists(Application.StartupPath & "\" & FileName) = True Then
            ' ReadSchema applies the schema written inline in the file before loading its rows.
            ' This call is outside any Try, so malformed XML or a read error propagates to the
            ' caller, unlike in PReadStreamFile.
            dsList.ReadXml(Application.StartupPath & "\" & FileName, System.Data.XmlReadMode.ReadSchema)
            Return dsList
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reports whether sFullName, once resolved, lies strictly inside the folder sBase. Both
    ''' file-reading methods call it before opening anything.
    ''' </summary>
    Private Shared Function PInBaseFolder(ByVal sBase As String, ByVal sFullName As String) As Boolean
        Try
            ' GetFullPath collapses ".." segments. Trimming separators and then adding exactly one
            ' makes the root end in a single separator. For example, base "C:\App" becomes
            ' "C:\App\", so "C:\AppOther\x" does not match the prefix while "C:\App\x" does.
            Dim sRoot As String = Path.GetFullPath(sBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sTarget As String = Path.GetFullPath(sFullName)
            ' The comparison is ordinal and ignores case, so "c:\app\X" matches the root
            ' "C:\App\". A target equal to the base folder itself lacks the trailing separator and
            ' returns False.
            Return sTarget.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that GetFullPath rejects, such as Nothing or names with invalid characters,
            ' end up here. Both callers then treat the file as not available.
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace

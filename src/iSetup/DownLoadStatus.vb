Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Drawing.Drawing2D
Imports System.IO
Namespace iSetup
''' <summary>
''' Windows Forms dialog that downloads a server-supplied list of files into sFilePath one per timer
''' tick, then creates a desktop shortcut and, on the button, runs post-install registration steps.
''' The caller must set the public fields (sFilePath, iEnID, iFunctionID, bUpdate, iUserCode,
''' sVersion) before the form loads.
''' </summary>
Public Class DownLoadStatus
    Inherits System.Windows.Forms.Form


    Public sFilePath As String
    Public iEnID As Integer
    Public iFunctionID As Integer
    Public bUpdate As Boolean = False '是否更新操作(不带工作站编号)..是则置为 True, 否则为 False
    Public iUserCode As Integer

    Private sIP, sPort As String
    ''' <summary>
    ''' Drives retry in tmeUpdate_Tick: after a failure (-1) the same file is tried once more, and a
    ''' second failure stops the run.
    ''' </summary>
    Private iUpdateResult As Integer = 1   '上一个文件的下载结果: 1 成功, -1 失败
    Public sVersion As String
    Private oDownLoad As DownLoadFile
    Private iMachineCode As Integer
    ''' <summary>
    ''' Position of the next file in sUpdateFiles; it doubles as the progress bar value, and the run
    ''' is finished when it equals iFileCount.
    ''' </summary>
    Private iFileIndex As Integer
    Private iFileCount As Integer
    Private sUpdateFiles() As String
    Private sCurFileName As String
    ''' <summary>
    ''' Names here are downloaded only when no local copy exists, so an existing file of that name
    ''' in sFilePath is never replaced.
    ''' </summary>
    Private sUnDownLoadFile() As String = {"PosDB.mdb"}


#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region


    ''' <summary>
    ''' The form hides itself until it knows there is work to do; it is shown only when the server
    ''' returns at least one file, and closes silently otherwise.
    ''' </summary>
    Private Sub DownLoadStatus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dcMac(0) As DataRow
        Dim dcMacAcc(0) As DataRow
        Dim sFile1, sFile2 As String

        Me.Hide()
        ' PGetIPPort must succeed first because it creates oDownLoad, which PGetUpdateFiles uses
        ' further down.
        If PGetIPPort() = True Then
            iMachineCode = DownLoadFile.PGetMacCode(1)
            sFile1 = "SpermitStation.xml"
            sFile2 = "SpermitStationAcc.xml"
            ' Both permission XML files must be readable; if either call returns Nothing the form
            ' closes without a message.
            If DownLoadFile.PChkMacID(sFile1) Is Nothing Or DownLoadFile.PChkMacID(sFile2) Is Nothing Then
                Me.Close()
                Exit Sub
            End If
            ' With Or, the machine check is skipped entirely when both tables are empty; once
            ' either has rows, the machine code must appear in both tables or access is refused.
            If DownLoadFile.PChkMacID(sFile1).Tables(0).Rows.Count > 0 Or DownLoadFile.PChkMacID(sFile2).Tables(0).Rows.Count > 0 Then
                dcMac = DownLoadFile.PChkMacID(sFile1).Tables(0).Select("JMachineID =" & iMachineCode)
                dcMacAcc = DownLoadFile.PChkMacID(sFile2).Tables(0).Select("JMachineID =" & iMachineCode)
                If dcMac.Length < 1 Or dcMacAcc.Length < 1 Then
                    MsgBox("你无权访问启网服务器．请在服务器中的'工作站访问权限设置'添加本机器号．本程序即将关闭!本机的机器号是:" & iMachineCode, MsgBoxStyle.Information, "提示")
                    Me.Close()
                    Exit Sub
                End If
            End If
            PSetEnglish()
            ' Only the last digit of iUserCode is sent, e.g. 1009956943 passes "3".
            sUpdateFiles = oDownLoad.PGetUpdateFiles(iFunctionID, bUpdate, Microsoft.VisualBasic.Right(iUserCode, 1))
            iFileCount = sUpdateFiles.Length
            If iFileCount = 0 Then
                Me.Close()
            Else
                pgbCurrent.Maximum = iFileCount
                Me.Show()
                ' Downloading starts on the timer instead of here so the form can paint before the
                ' first blocking download.
                tmeUpdate.Enabled = True
            End If
        Else
            Me.Close()

        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim rect As New Rectangle(0, 0, 0, 0)

        ' A minimized form has an empty client rectangle, and LinearGradientBrush throws
        ' ArgumentException for an empty rectangle, so painting is skipped then.
        If Me.ClientRectangle <> rect Then
            Using lgb As New LinearGradientBrush( _
                           Me.ClientRectangle, _
                           Color.FromArgb(252, 252, 254), _
                           Color.FromArgb(236, 233, 216), _
                           45)
                e.Graphics.FillRectangle(lgb, Me.ClientRectangle)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' The same button stops a run or finishes it; either way the timer is switched off first so no
    ''' further file is started, and then the install steps for iFunctionID run before the form
    ''' closes.
    ''' </summary>
    Private Sub btnStop_Click(ByVal p_sender As System.Object, ByVal p_e As System.EventArgs) Handles btnStop.Click
        Dim sDllFile As String
        tmeUpdate.Enabled = False
        If iFunctionID = 0 Then
            sDllFile = sFilePath & "\FastReport3.dll"
            If File.Exists(sDllFile) Then
                ' Registers the DLL silently (/s) and does not wait for regsvr32 to finish.
                System.Diagnostics.Process.Start("regsvr32.exe", "/s """ & sDllFile & """").Dispose()
            End If

            If File.Exists(sFilePath & "\Caspol.exe") Then
                Using p_process As New Process()
                    ' Runs caspol quietly to add a FullTrust code group for ExcelWorkbook.dll by
                    ' URL; the process is started but not awaited.
                    p_process.StartInfo = New ProcessStartInfo(sFilePath & "\caspol.exe", " -q -u -ag All_Code -url """ & sFilePath & "\ExcelPrint\ExcelWorkbook.dll"" FullTrust -n myExcelApp")
                    p_process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    p_process.Start()
                End Using
            End If
            If File.Exists(sFilePath & "\ExcelPrint\ExcelStyle.exe") Then
                Using p_process As New Process()
                    p_process.StartInfo = New ProcessStartInfo(sFilePath & "\ExcelPrint\ExcelStyle.exe")
                    p_process.Start()
                    ' Waits for ExcelStyle.exe to exit so the file copy below runs after it.
                    p_process.WaitForExit()
                End Using
                Dim p_di1 As New DirectoryInfo(Application.StartupPath & "\ExcelPrint")
                If Not p_di1.Exists Then p_di1.Create()
                Dim p_di2 As New DirectoryInfo(sFilePath & "\ExcelPrint")
                Dim p_fi1 As FileInfo
                For Each p_fi1 In p_di1.GetFiles()
                    Try
                        ' Overwrite is False, so files already present make CopyTo throw; the
                        ' empty Catch skips them and the copy continues with the next file.
                        p_fi1.CopyTo(sFilePath & "\ExcelPrint\" & p_fi1.Name, False)
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If
        If iFunctionID = 80013 Then
            If File.Exists(sFilePath & "\Caspol.exe") Then
                Using p_process As New Process()
                    p_process.StartInfo = New ProcessStartInfo(sFilePath & "\caspol.exe", " -q -u -ag All_Code -url """ & sFilePath & "\ExcelPrint\ExcelWorkbook.dll"" FullTrust -n myExcelApp")
                    p_process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    p_process.Start()
                End Using
            End If
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Chooses the shortcut caption from iFunctionID, iEnID, sVersion and the last digit of
    ''' iUserCode, and the target executable from iFunctionID (plus last digit "2" for 80008), then
    ''' writes a .lnk on the desktop.
    ''' </summary>
    Private Sub PCreateShortCut(ByVal sPath As String)
        Dim sLnkFromAppName, sAppName As String
        sLnkFromAppName = Nothing
        sAppName = Nothing
        Select Case iFunctionID
            Case 0
                If iEnID = 0 Then '中文.
                    ' This exact user code takes precedence over the last-digit "6" check below.
                    If iUserCode = 1009956943 Then
                        sLnkFromAppName = "启网进销存.NET客户机"
                    ElseIf Microsoft.VisualBasic.Right(iUserCode, 1) = "6" Then 'MemberVIP
                        sLnkFromAppName = "启网会员管理系统"
                    Else
                        Select Case sVersion
                            Case "1"
                                sLnkFromAppName = "启网分销.NET客户机在线试用"
                            Case "2"
                                sLnkFromAppName = "启网分销.NET客户机在线版"
                            Case Else
                                sLnkFromAppName = "启网分销连锁.NET"
                        End Select
                    End If
                Else
                    Select Case sVersion
                        Case "1"
                            sLnkFromAppName = "TallaZo Client.NET Online Trial"
                        Case "2"
                            sLnkFromAppName = "TallaZo Client.NET Online"
                        Case Else
                            If Microsoft.VisualBasic.Right(iUserCode, 1) = "6" Then 'MemberVIP
                                sLnkFromAppName = "TallaZo VIP"
                            Else
                                sLnkFromAppName = "TallaZo Client.NET"
                            End If
                    End Select
                End If
                sAppName = "TSNET.EXE"

            Case 80008
                If iEnID = 0 Then '中文.
                    Select Case sVersion
                        Case "1"
                            sLnkFromAppName = "启网POS.NET在线试用"
                        Case "2"
                            sLnkFromAppName = "启网POS.NET在线版"
                        Case Else
                            sLnkFromAppName = "启网POS.NET"
                    End Select
                Else
                    Select Case sVersion
                        Case "1"
                            sLnkFromAppName = "TallaZo POS.NET Online Trial"
                        Case "2"
                            sLnkFromAppName = "TallaZo POS.NET Online"
                        Case Else
                            sLnkFromAppName = "TallaZo POS.NET"
                    End Select
                End If
                If Microsoft.VisualBasic.Right(iUserCode, 1) = "2" Then '远程店
                    sAppName = "TSServicePOS.exe"
                Else
                    sAppName = "TSPOS.EXE"
                End If

            Case 80013
                If iEnID = 0 Then '中文.
                    Select Case sVersion
                        Case "1"
                            sLnkFromAppName = "启网财务.NET在线试用"
                        Case "2"
                            sLnkFromAppName = "启网财务.NET在线版"
                        Case Else
                            sLnkFromAppName = "启网财务.NET"
                    End Select
                Else
                    Select Case sVersion
                        Case "1"
                            sLnkFromAppName = "TallaZo ACC.NET Online Trial"
                        Case "2"
                            sLnkFromAppName = "TallaZo ACC.NET Online"
                        Case Else
                            sLnkFromAppName = "TallaZo ACC.NET"
                    End Select
                End If
                sAppName = "TSACC.EXE"
        End Select
        ' The caption doubles as the file name, so a rerun with the same settings finds and
        ' deletes the old shortcut first.
        Dim sLnkPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & sLnkFromAppName & ".Lnk"

        If File.Exists(sLnkPath) Then
            File.Delete(sLnkPath)
        End If
        Try
            ' WScript.Shell is late-bound through COM; if it cannot be created or saved, the user
            ' is told to make the shortcut manually and the install is not treated as failed.
            Dim wsh As Object = CreateObject("WScript.Shell")
            Dim shortcut As Object = wsh.CreateShortcut(sLnkPath)
            shortcut.TargetPath = sPath & "\" & sAppName
            shortcut.Description = sLnkFromAppName
            shortcut.IconLocation = sPath & "\" & sAppName
            ' For a WScript shortcut, 1 means a normal window.
            shortcut.WindowStyle = 1
            shortcut.Save()
        Catch ex As Exception
            MessageBox.Show("程序不能创建快捷方式,这可能与您的操作系统有关." & vbCrLf & "您可以进入程序安装目录右击该程序,并选择'发送到桌面方式'", "TallaZo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one file per tick: the timer is disabled on entry and re-enabled only when the next
    ''' file should be processed, so a stop or failure leaves it off.
    ''' </summary>
    Private Sub tmeUpdate_Tick(ByVal p_sender As System.Object, ByVal p_e As System.EventArgs) Handles tmeUpdate.Tick
        tmeUpdate.Enabled = False
        If iFileIndex < iFileCount Then
            sCurFileName = sUpdateFiles(iFileIndex)
            ' A name that would resolve outside sFilePath ends the run as a failure without
            ' re-enabling the timer.
            If Not PIsInFolder(sFilePath, sCurFileName) Then
                PDownDefeatTip()
                Exit Sub
            End If
            ' Skip case: the index advances without downloading, and the jump to lblNext1 still
            ' lets the last skipped file trigger completion.
            If (Array.IndexOf(Of String)(sUnDownLoadFile, sCurFileName) >= 0) Then
                If File.Exists(sFilePath & "\" & sCurFileName) Then
                    iFileIndex = iFileIndex + 1
                    pgbCurrent.Value = iFileIndex
                    tmeUpdate.Enabled = True
                    GoTo lblNext1
                End If
            End If
            If iEnID = 0 Then
                lblFileMsg.Text = "正在更新文件： " & sCurFileName
            Else
                lblFileMsg.Text = "Update file: " & sCurFileName
            End If

            Select Case iUpdateResult
                Case 1
                    ' On success the index advances; on failure it stays, the timer still
                    ' restarts, and the next tick retries the same file through Case -1.
                    iUpdateResult = oDownLoad.PRecStreamAndZipFile(iFunctionID, sFilePath, sCurFileName)
                    If iUpdateResult = 1 Then
                        iFileIndex = iFileIndex + 1
                    End If
                    pgbCurrent.Value = iFileIndex
                    tmeUpdate.Enabled = True
                Case -1
                    ' Second attempt: e.g. a file fails (result -1), is retried, fails again, and
                    ' the defeat message is shown with the timer left off; if the retry succeeds,
                    ' iUpdateResult returns to 1 and normal flow resumes.
                    iUpdateResult = oDownLoad.PRecStreamAndZipFile(iFunctionID, sFilePath, sCurFileName)
                    If iUpdateResult = 1 Then
                        iFileIndex = iFileIndex + 1
                        pgbCurrent.Value = iFileIndex
                        tmeUpdate.Enabled = True
                    Else
                        PDownDefeatTip()
                    End If
            End Select

        End If
lblNext1:
        ' Reached after every tick, so completion is detected on the tick that handles the last
        ' file.
        If iFileIndex = iFileCount Then
            lblFileMsg.Text = ""
            PCreateShortCut(sFilePath)

            ' Needed because the success branch above re-enabled the timer even when this was the
            ' last file.
            tmeUpdate.Enabled = False
            PDownSucessTip()

        End If
    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and requires the target to lie strictly inside the base
    ''' folder; e.g. base "C:\App" with "..\x.dll" gives "C:\x.dll", which does not start with
    ''' "C:\App\", so False.
    ''' </summary>
    Private Function PIsInFolder(ByVal sBase As String, ByVal sName As String) As Boolean
        Try
            Dim sRoot As String = Path.GetFullPath(sBase & "\")
            Dim sTarget As String = Path.GetFullPath(sBase & "\" & sName)
            ' The length test rejects an empty name, which resolves to the root folder itself.
            Return sTarget.Length > sRoot.Length AndAlso sTarget.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on invalid path characters, and such names are treated as outside
            ' the folder.
            Return False
        End Try
    End Function

    Private Sub PDownSucessTip()
        If iEnID = 0 Then
            lblFileMsg.Text = "文件更新成功!"
            btnStop.Text = "完成"
        Else
            lblFileMsg.Text = "File update success!"
            btnStop.Text = "success"
        End If
    End Sub

    Private Sub PDownDefeatTip()
        If iEnID = 0 Then
            lblFileMsg.Text = "文件更新失败!"
            btnStop.Text = "失败"
        Else
            lblFileMsg.Text = "File update defeat!"
            btnStop.Text = "defeat"
        End If
    End Sub

    Private Sub PSetEnglish()
        ' Only iEnID = 1 switches to English here; the designer defaults stay for every other
        ' value.
        If iEnID = 1 Then
            lblMessage.Text = "Loading…"
            btnStop.Text = "Stop"
            Me.Text = "TallaZo Smart setup"
        End If
    End Sub

    ''' <summary>
    ''' Reads the machine code, logs in to obtain the server address and HTTP port, and builds
    ''' oDownLoad; returns False and informs the user if any step throws or the connection check
    ''' fails.
    ''' </summary>
    Private Function PGetIPPort() As Boolean

        Dim bCheck As Boolean = True
        ' Shadows the class field of the same name, so this value is used only for the login;
        ' DownLoadStatus_Load fills the field separately.
        Dim iMachineCode As Integer
        Dim oStatus As StatusForm = Nothing
        Try
            Dim sLoadingMsg As String
            If iEnID = 0 Then
                sLoadingMsg = "正在连接服务器......"
            Else
                sLoadingMsg = "Connecting server......"
            End If
            oStatus = New StatusForm
            oStatus.Show(sLoadingMsg)
            Using strReader As New StreamReader(sFilePath & "\AStationPara.dat")
                ' Only the first line of the file is used, converted implicitly to Integer; a
                ' non-numeric line throws and is handled as a connection failure.
                iMachineCode = strReader.ReadLine
            End Using
            Dim oIPPort As New IPPort
            oIPPort.sPath = sFilePath
            sIP = oIPPort.PClientLogin(iMachineCode)
            sPort = oIPPort.sHttpPort
            oDownLoad = New DownLoadFile(sIP, sPort)
            bCheck = oDownLoad.PChkConnect()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            bCheck = False
        Finally
            ' The status window is closed whether or not the connection succeeded.
            oStatus.Close()
        End Try

        ' After an exception the user sees the exception text and then this connection message as
        ' well.
        If bCheck = False Then
            If iEnID = 0 Then
                MessageBox.Show("未能连接服务器，请检查网络!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Can not connect server, please inspect the network!", "prompt", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        Return bCheck
    End Function

End Class
End Namespace

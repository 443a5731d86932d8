''' <summary>
''' Runs the DownLoadStatus window end to end with the fields Setup.Main would set, pumping its
''' messages in PRun instead of Application.Run. The stop button's caption is the signal: it reads
''' "停止" or "Stop" while work goes on and changes once the update ends. PRun returns then, when the
''' window closes, or after 60 seconds. The tests cover an English install with its shortcut,
''' refusal by the permission list, and a failing update.
''' </summary>
Public Class DownLoadStatusTests
    ''' <summary>
    ''' Runs the installer's window with the fields that Setup.Main sets, against the hosted server
    ''' named by the station file, until the update has ended in success or failure.
    ''' </summary>
    Private Shared Function PRun(ByVal sFolder As String, ByVal iEnID As Integer, ByVal iFunctionID As Integer, ByVal iUserCode As Integer) As DownLoadStatus
        Server.PStart()
        File.AppendAllText(sFolder & "/AStationPara.dat", New IPPort().PSetPassNumber("data(" & Server.sPort & ")127.0.0.1"))
        Dim oStatus As New DownLoadStatus
        oStatus.sFilePath = sFolder
        oStatus.iEnID = iEnID
        oStatus.iFunctionID = iFunctionID
        oStatus.bUpdate = False
        oStatus.iUserCode = iUserCode
        oStatus.sVersion = "3"
        oStatus.Show()
        Dim dEnd As Date = Now.AddSeconds(60)
        ' AndAlso binds looser than And, so a disposed window ends the loop before its Controls
        ' are read. The 60-second deadline is tested together with the caption.
        Do While Not oStatus.IsDisposed AndAlso (oStatus.Controls("btnStop").Text = "停止" Or oStatus.Controls("btnStop").Text = "Stop") And Now < dEnd
            ' With no Application.Run loop, DoEvents is what lets the window handle its queued
            ' messages and move on.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return oStatus
    End Function

    <Fact>
    Public Sub InstallsAndMakesShortcutInEnglish()
        Dim sDesktop As String = PNewFolder()
        ' The desktop shortcut is expected in this temporary folder, as the check on the .Lnk file
        ' below shows.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", sDesktop)
        Dim sFolder As String = PNewFolder("1000004101")
        ' An existing PosDB.mdb must keep its content although the server holds a new one.
        File.WriteAllText(sFolder & "/PosDB.mdb", "old")
        Dim oStatus As DownLoadStatus = PRun(sFolder, 1, 80008, 1000000012)
        Assert.Equal("TallaZo Smart setup", oStatus.Text)
        Assert.Equal("File update success!", oStatus.Controls("lblFileMsg").Text)
        Assert.Equal("new TSServicePOS.exe", File.ReadAllText(sFolder & "/TSServicePOS.exe"))
        Assert.Equal("old", File.ReadAllText(sFolder & "/PosDB.mdb"))
        ' WshShell's Save wrote the link as name=value lines. The target joins the folder and the
        ' file name with a backslash.
        Assert.Contains("TargetPath=" & sFolder & "\TSServicePOS.exe", File.ReadAllLines(sDesktop & "/TallaZo POS.NET.Lnk"))
        CType(oStatus.Controls("btnStop"), Button).PerformClick()
        Assert.True(oStatus.IsDisposed)
    End Sub

    <Fact>
    Public Sub RefusesWithoutPermission()
        Dim sList As String = Application.StartupPath & "/SpermitStationAcc.xml"
        Dim sSaved As String = File.ReadAllText(sList)
        ' Answers the window's message boxes, keeping their titles, and keeps errors raised in its Load.
        Dim sCaptions As New List(Of String)
        Dim oTimer As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        ' Only the dialogs are modal, so the status window itself
                                        ' is never closed here.
                                        If oForm.Modal Then sCaptions.Add(oForm.Text) : oForm.Close()
                                    Next
                                End Sub
        Dim oErrors As New List(Of Exception)
        Dim oOnError As Threading.ThreadExceptionEventHandler = Sub(o, e) oErrors.Add(e.Exception)
        AddHandler Application.ThreadException, oOnError
        Try
            ' A missing list, then a list without this machine: the window closes and installs nothing.
            File.Delete(sList)
            Dim sFolder As String = PNewFolder("1000004101")
            Assert.True(PRun(sFolder, 1, 80008, 1000000012).IsDisposed)
            ' A list whose only row has JMachineID 0 still leaves this machine out, so the window
            ' closes again.
            File.WriteAllText(sList, sSaved.Replace("</NewDataSet>", "<SpermitStationAcc><JMachineID>0</JMachineID></SpermitStationAcc></NewDataSet>"))
            Assert.True(PRun(sFolder, 1, 80008, 1000000012).IsDisposed)
            ' Across both refusals only one message box appears, and it is titled "提示".
            Assert.Equal({"提示"}, sCaptions)
            Assert.False(File.Exists(sFolder & "/TSServicePOS.exe"))
            Assert.Empty(oErrors)
        Finally
            RemoveHandler Application.ThreadException, oOnError
            oTimer.Dispose()
            ' Restores the list so later tests that read it find the original.
            File.WriteAllText(sList, sSaved)
        End Try
    End Sub

    <Fact>
    Public Sub FileFailingTwiceShowsFailure()
        Dim sFolder As String = PNewFolder("1000004101")
        ' Language 0 gives the Chinese texts. A file of this update fails, so the label shows the
        ' failure and the button reads "失败", which ends PRun's wait.
        Dim oStatus As DownLoadStatus = PRun(sFolder, 0, 80013, 1000000011)
        Assert.Equal("文件更新失败!", oStatus.Controls("lblFileMsg").Text)
        Assert.Equal("失败", oStatus.Controls("btnStop").Text)
        CType(oStatus.Controls("btnStop"), Button).PerformClick()
        Assert.True(oStatus.IsDisposed)
    End Sub
End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts TDownLoad.TransDownLoad and the registration web service on 127.0.0.1 once per run, with
''' the update server's files beside the test program as the server keeps them.
''' </summary>
Friend Module Server
    Friend Const sPort As String = "18085"
    Private bStarted As Boolean = False

    Friend Sub PStart()
        If bStarted Then Return
        bStarted = True
        File.WriteAllBytes(Application.StartupPath & "/TSSetup.dll", My.Resources.DllRes.TSSetup)
        Directory.CreateDirectory(Application.StartupPath & "/Upgrade")
        For Each sName As String In New String() {"TSServicePOS.exe", "PosDB.mdb", "ExcelWorkbook.dll"}
            Using oOut As FileStream = File.Create(Application.StartupPath & "/Upgrade/" & sName)
                ICSharpCode.SharpZipLib.BZip2.BZip2.Compress(New MemoryStream(Text.Encoding.UTF8.GetBytes("new " & sName)), oOut, False, 9)
            End Using
        Next
        File.WriteAllText(Application.StartupPath & "/Upgrade/TSACC.EXE", "not BZip2")
        Host.PStart(CInt(sPort))
        Service.PStart(New Uri(Configuration.ConfigurationManager.AppSettings("TSStartUpUrl")).GetLeftPart(UriPartial.Authority) & "/")
    End Sub

    ''' <summary>A new install folder whose AStationPara.dat holds the given lines.</summary>
    Friend Function PNewFolder(ByVal ParamArray sLines() As String) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sFolder)
        File.WriteAllLines(sFolder & "/AStationPara.dat", sLines)
        Return sFolder
    End Function
End Module
